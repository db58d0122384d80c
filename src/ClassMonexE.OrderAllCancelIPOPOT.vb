' Drives an embedded WebView2 browser through a brokerage web site to cancel pending IPO demand
' declarations one at a time. It first decides whether the session is already logged in from the
' form's visibility, the page title, the URL and a last-login text on MY PAGE; otherwise it calls
' LoginT and stops on return codes 8, -1 or 9. It then opens the declaration list and loops,
' cancelling the first listed entry on each pass and typing the trading password on the on-screen
' security keyboard when a pinNo field appears. Results go out through the shared fields errmess,
' ReturnCd and mess, and each path out of the Try reaches RETRY_M1, which sets FinishSW.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Partial Public Class ClassMonexE
    Inherits ClassBase

    ''' <summary>
    ''' '全部注文取消（IPO)
    ''' </summary>
    ''' <returns></returns>
    Public Async Function OrderAllCancelIPOPOT(a区分 As String) As Task
        DebugPrint("ClassMonexE::OrderAllCancelIPOPOT R:000", "Log.txt")
        Plist = ""
        Try
            ' When AssignForm returns True, the WebView2 control is initialised here, before view2
            ' is used below.
            If AssignForm("マネックス", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            Dim logined As Integer

            ' logined becomes 1 only when the form is visible, the title is not the login page and
            ' the URL contains the site path; Option Compare Text makes these InStr checks
            ' case-insensitive.
            logined = 0
            If Form.Visible = True Then
                If view2.CoreWebView2.DocumentTitle <> "ログイン／マネックス証券" And InStr(view2.CoreWebView2.Source, "monex.co.jp/pc/") > 0 Then
                    logined = 1
                End If
            End If

            If logined = 1 Then
                Await DispatchByText("a", "MY PAGE", 1)
                Await EdgeComplete("footer_common", 0, 0)
                Await Sleep(m_option_sleep)

                Dim bodyText As String
                ' ExecuteScriptAsync returns the text JSON-encoded, with quotes and escapes, but a
                ' plain substring search still finds the last-login marker.
                bodyText = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(bodyText, "最終ログイン") = 0 Then
                    ' ログインしていない
                    logined = 0
                End If
            End If

            If logined = 0 Then
                'ログインしていない場合
                Await LoginT()
                ' errmess is set and ReturnCd is left as LoginT set it, so the caller sees the
                ' login result when the jump skips all cancel work.
                If ReturnCd = 8 Or ReturnCd = -1 Then 'ユーザーエラー
                    errmess = "失敗(ログインエラー)"
                    GoTo RETRY_M1
                End If
                If ReturnCd = 9 Then 'IE TimeOut
                    errmess = "失敗(IE TimeOut)"
                    GoTo RETRY_M1
                End If
                Await Sleep(m_option_sleep)
            End If
            DebugPrint("ClassMonexE::OrderAllCancelIPOPOT R:001", "Log.txt")


            '取引ボタンをクリック
            Await DispatchByText("a", "株式取引", 1)
            '銘柄を探す
            Await EdgeComplete("銘柄を探す", 0, 0)
            Await Sleep(m_option_sleep)
            DebugPrint("ClassMonexE::OrderAllCancelIPOPOT R:002", "Log.txt")


            '需要申告
            Await QueryClick("document.querySelector('#gn_service- > div.l-main > div.maininfo > div > div > div.col-xs-3 > div.local-navi-block.type-separate-line > ul > li:nth-child(1) > a')", 20000)
            '需要申告一覧
            Await QueryClick("document.querySelector('#gn_service-lm_ipo > div.l-main > div:nth-child(2) > div > div.col-xs-3 > div > div > div.local-navi-block.border-bottom.type-dashed > ul > li.lm_ipoorder > a')", 20000)

            Const F名称 As String = "新規公開 需要申告取消 内容確認"

            ' Each pass cancels the first remaining declaration; the loop ends when the list page
            ' no longer contains the "text-button type-ssama3" class.
            Do
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                '最初に現れるメイン取消ボタン
                If InStr(html, "text-button type-ssama3") = 0 Then
                    Exit Do
                End If
                DebugPrint("ClassMonexE::OrderAllCancelIPOPOT R:003", "Log.txt")

                '次へボタン押下(取消)
                Await DispatchByText("a", "取消", 1)
                '新規公開 需要申告取消 内容確認
                Await EdgeComplete(F名称, 0, 0)

                Await Sleep(m_option_sleep)
                '取引パスワード入力
                html = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.getElementsByName('pinNo')[0];e.outerHTML;")
                ' A missing element serialises as the JSON text "null", so any other value means
                ' the password field is on the page.
                If html <> "null" Then
                    '取引パスワードが表示されている場合
                    Await view2.ExecuteScriptAsync("document.getElementsByName('pinNo')[0].focus();")
                    ' Thread.Sleep blocks the calling thread for 100 ms, unlike the awaited Sleep
                    ' calls elsewhere.
                    Call System.Threading.Thread.Sleep(100)

                    'セキュリティキーボードで入力
                    Await DispatchByText("a", "セキュリティキーボードで入力", 1)
                    Call System.Threading.Thread.Sleep(100)

                    Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all'))[0].click();")

                    'キー一覧を取得
                    Dim keyMap As New Dictionary(Of String, Integer)
                    Dim keyCountText As String = Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all').length;")
                    ' The count arrives as JSON number text, so "10" converts to 10.
                    Dim keyCount As Integer = CType(keyCountText, Integer)

                    Dim i As Integer
                    ' Maps each key's label, with JSON quotes stripped, to its zero-based index; a
                    ' key labelled 7 in the fourth position gives keyMap("7") = 3. Two keys with
                    ' the same label make Add throw, which ends in the Catch.
                    For i = 1 To keyCount
                        Dim keyText As String = Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all')[" & i - 1 & "].innerText;")
                        Dim keyName As String = Replace(keyText, """", "")
                        Call keyMap.Add(keyName, i - 1)
                    Next

                    Dim pinLength As Integer = Len(m_pin)
                    'セキュリティキーボードで入力
                    Await DispatchByText("a", "セキュリティキーボードで入力", 1)
                    Call System.Threading.Thread.Sleep(100)
                    ' Mid is one-based, so i runs from 1 to the PIN length; a PIN character with
                    ' no matching key throws KeyNotFoundException and ends in the Catch with
                    ' ReturnCd 8.
                    For i = 1 To pinLength
                        Dim pinChar As String = Mid(m_pin, i, 1)
                        Dim keyIndex As Integer = keyMap(pinChar)
                        Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all')[" & keyIndex & "].click();")
                        System.Threading.Thread.Sleep(100)
                    Next

                End If
                DebugPrint("ClassMonexE::OrderAllCancelIPOPOT R:004", "Log.txt")

                '実行
                Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('input.text-button-or.ml-40');e.click();")
                '注文取り消し完了
                Await EdgeComplete("", 0, 0)

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' A match leaves errmess empty, and the loop goes on to the next declaration.
                ret = InStr(html, "受け付けました")
                If ret > 0 Then
                    '取引が成功している場合
                    DebugPrint("ClassMonexE::OrderAllCancelIPOPOT R:005", "Log.txt")
                    errmess = ""
                ElseIf InStr(html, "取引パスワードエラー") > 0 Then
                    '取引パスワードエラーの場合
                    DebugPrint("ClassMonexE::OrderAllCancelIPOPOT R:0051", "Log.txt")
                    errmess = "失敗(取引パスワードエラー)"
                    GoTo RETRY_M1
                ElseIf InStr(html, "errormessage") > 0 Then
                    '注文取り消し時にエラーの場合
                    DebugPrint("ClassMonexE::OrderAllCancelIPOPOT R:0052", "Log.txt")
                    ' The first error message is unquoted and wrapped, giving errmess such as
                    ' "失敗(message)".
                    txt = Await view2.ExecuteScriptAsync("document.getElementsByClassName('errormessage')[0].innerText;")
                    txt = Replace(txt, """", "")
                    errmess = "失敗(" & txt & ")"
                    GoTo RETRY_M1
                Else
                    ' Any result page that matches none of the known texts counts as a failure.
                    errmess = "失敗(需要申告実行エラー)"
                    GoTo RETRY_M1
                End If
                DebugPrint("ClassMonexE::OrderAllCancelIPOPOT R:006", "Log.txt")
                'もう一度
                Await QueryClick("document.querySelector('#gn_stock-sm_ipoorder > div.main > div > div.complete > div > form > div > p:nth-child(2) > a')", 20000)
            Loop
        Catch exc As Exception
            DebugPrint("ClassMonexE::OrderAllCancelT R:008", "Log.txt")
            ' Any exception in the steps above sets ReturnCd to 8, records the message in mess,
            ' shows it in a message box, then falls through to RETRY_M1.
            ReturnCd = 8
            mess = "システムエラー(" & exc.Message & ")"
            MsgBox("マネックス証券でシステムエラー(" & exc.Message & ")")
        End Try
RETRY_M1:
        DebugPrint("ClassMonexE::OrderAllCancelT R:009", "Log.txt")
        ' FinishSW is set to 1 whether the run succeeded, failed or raised an exception.
        FinishSW = 1
    End Function

End Class
