' Cancels every pending IPO book-building application by driving a WebView2 browser session
' through the broker's member pages. The method first reuses a live logged-in page or logs in
' again, then opens the IPO application inquiry, clicks one cancel link, submits the confirmation
' and starts over until no application or cancel link remains. Status is reported through shared
' fields (ErrCd, errmess, result, ReturnCd, FinishSW), and every path ends at the LL label.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Newtonsoft.Json

Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2

    Async Function OrderAllCancelIPOPOT(ByVal a区分 As String) As Task
        ' Resets the shared status fields so a caller never reads the outcome of an earlier call.
        ErrCd = 0
        errmess = ""
        result = 0

        ' With Option Compare Text this comparison ignores case, so "ipo" is also accepted; any
        ' other value skips all browser work.
        If a区分 <> "IPO" Then
            errmess = "区分コードエラー"
            GoTo LL
        End If
        Dim _３セットデータ(100) As String

        Dim flg As Integer
Title:
        Try

            If AssignForm("三菱UFJ eスマート", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync()
            End If
GetMeisai:
            If Form.Visible Then
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim myUrl As String = view2.CoreWebView2.Source
                ' The current session is reused only when the form is visible, the URL is on
                ' kabu.co.jp and no login screen is shown; otherwise flg stays 0 and a login
                ' follows.
                If InStr(html, "お客様ログイン画面", CompareMethod.Text) = 0 And InStr(myUrl, ".kabu.co.jp/", CompareMethod.Text) > 0 Then
                    flg = 1
                End If
            End If
            If flg = 1 Then
                DebugPrint("ClassKabucomE2:: OrderAllCancelIPOPO R:001", "Log.txt")

                ' Opening My Page also checks the session: if the page reached has no "SearchWord"
                ' marker, flg drops back to 0 and a fresh login is forced.
                Await DispatchByHTML("a", "*マイページ*", 1)
                Await EdgeComplete("footer", 0, 0)

                Await Sleep(ClassBase.m_option_sleep)
                html = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('body');e.outerHTML;")
                html = ConvHTML(html)

                If InStr(html, "SearchWord") = 0 Then
                    flg = 0
                End If
            End If
            If flg = 0 Then
                'Login/0:中断,1:成功,-1:失敗,8:略(完了扱い),9:TimeOut
                DebugPrint("ClassKabucomE2:: OrderAllCancelIPOPO R:002", "Log.txt")

                ' ReturnCd 8 and 9 abort with result -2; other login codes carry on to the IPO
                ' pages.
                Await LoginT()
                If ReturnCd = 8 Then
                    result = -2
                    GoTo LL
                End If
                If ReturnCd = 9 Then
                    result = -2
                    GoTo LL
                End If
                Await Sleep(ClassBase.m_option_sleep)
            End If

            errmess = ""

            'ページＯＫ
            Dim statusUrl As String = cutoff(view2.CoreWebView2.Source, "", ".kabu.co.jp/", 1, 0, 0) & ".kabu.co.jp/members/trade/Status/OrderStatusIPO.asp"
            DebugPrint("ClassKabucomE2:: OrderAllCancelIPOPO R:003", "Log.txt")


            Dim myUrl2 As String = view2.CoreWebView2.Source
            Dim myUrl3 As String = cutoff(myUrl2, "", "kabu.co.jp", 1, 0, 0)
            Dim 取消 As Integer = 0


' Each pass reloads the inquiry list from the IPO menu, because a cancellation changes the page
' and the next cancel link must be found again.
GetNewMeisai:
            DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:004", "Log.txt")

            '新規公開株（ＩＰＯ）をクリック
            Await DispatchByText("a", "新規公開株（IPO）", 1)
            Await EdgeComplete("新規公開株（IPO）メニュー", 0, 0)
            ' Thread.Sleep blocks the calling thread, unlike the awaited Sleep used elsewhere.
            Threading.Thread.Sleep(m_option_sleep)

            Await DispatchByText("a", "新規公開株申込照会", 1)
            Await EdgeComplete("新規公開株（らくらくＢＢ）　申込照会", 0, 0)
            Threading.Thread.Sleep(m_option_sleep)

            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            html = ConvHTML(html)

            ' One way the loop ends: the list reports no transactions. This is reached both on the
            ' first pass and after every application has been cancelled.
            If InStr(html, "該当するお取引情報はございません。") > 0 Then
                errmess = "失敗(IPO申込情報なし)"
                GoTo LL
            End If

            DebugPrint("ClassKabucomE2:: OrderAllCancelIPOPO R:007", "Log.txt")
            Await DispatchByHTML("a", "*ブックビル取消*", 1)
            ' A nonzero stat after dispatching the cancel link leads into the confirmation;
            ' otherwise the loop ends here.
            If stat <> 0 Then

GetAcceptance:
                Await EdgeComplete("footer", 0, 0)

                Await Sleep(ClassBase.m_option_sleep)
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                ' The password is typed only when the page does not show it as omitted;
                ' SerializeObject turns it into a quoted, escaped JavaScript string literal.
                If InStr(html, "【パスワード省略中】") = 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input[name=""Password""]').value=" + JsonConvert.SerializeObject(m_pass) + ";")
                End If

                DebugPrint("ClassKabucomE2:: OrderAllCancelIPOPO R:008", "Log.txt")
                ' A synthetic click event is dispatched on the update button to submit the
                ' cancellation.
                Await view2.ExecuteScriptAsync("e=document.querySelector('input[name=""update""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("受付番号", 0, 0)

                Threading.Thread.Sleep(m_option_sleep)

                If ReturnCd = 8 Then
                    result = -2
                    DebugMsgBox("失敗(取消処理)", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                    GoTo LL
                End If
                If ReturnCd = 9 Then
                    result = 0
                    errmess = "TimeOut(取消処理)"
                    GoTo LL
                End If
                取消 = 取消 + 1

                GoTo GetNewMeisai
            Else
                DebugPrint("ClassKabucomE2:: OrderAllCancelIPOPO R:009", "Log.txt")

            End If
            GoTo LL

        Catch ex As Exception
            DebugPrint("ClassKabucomE2::OrderAllCancelT R:099", "Log.txt")

            ' Errors end the method with ReturnCd 8 and the exception text in errmess, while
            ' result keeps its earlier value.
            ReturnCd = 8
            errmess = "システムエラー(" & ex.Message & ")"
        End Try
LL:

        DebugPrint("ClassKabucomE2::OrderAllCancelT R:010", "Log.txt")

        ' FinishSW is set on every path, including failures, so it signals only that the method
        ' has finished.
        FinishSW = 1 '完了

    End Function

End Class
