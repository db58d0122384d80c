' Scrapes the broker's new-listing (IPO) details through the WebView2 form. It opens or reuses the
' form and checks that the session is logged in, calling LoginT if it is not. It then opens the
' listing page and clicks each detail link in turn, reading that page's first table into mess and
' going back. Failures set errmess instead. Every path ends by setting FinishSW to 1 and closing a
' visible form.
Option Compare Text
Option Explicit On
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Runtime.InteropServices.ComTypes
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE
    Async Function GetIPOPOInfoT(ByVal a区分 As String) As Task Implements IClassMonexE.GetIPOPOInfoT

        Dim ret As Integer
        Dim i As Integer
        Dim msg As String
        Dim maxrow As Integer
        Dim cellHref(,) As String
        Dim url As String
        Dim maxindex As Integer
        Dim cellText(,) As String

        Try

            ' The buffers are reused for every detail page, and GetTableCells reports the rows it
            ' filled through maxrow.
            ReDim cellText(1000, 20)
            ReDim cellHref(1000, 20)

            DebugPrint("ClassMonexE::GetIPOPOInfoT R:000", "Log.txt")

            ' Cleared so that mess holds only this run's output; its emptiness later decides
            ' whether a block needs a leading line break.
            mess = ""

            '------------------------------------------------------------
            Do
                '新規公開を表示
                If AssignForm("マネックス", m_userid, m_pass, m_meigi, Me) = True Then
                    Await InitializeAsync()
                End If

                ' ret = 1 means a visible page other than the login page is already on the site;
                ' ret = 0 forces LoginT below.
                ret = 0
                If Form.Visible Then


                    msg = view2.CoreWebView2.DocumentTitle
                    url = view2.CoreWebView2.Source
                    If msg <> "ログイン／マネックス証券" And InStr(url, "monex.co.jp/pc/") > 0 Then
                        ret = 1
                    End If

                End If

                If ret = 1 Then
                    Await DispatchByText("a", "MY PAGE", 1)
                    Await EdgeComplete("footer_common", 0, 0)
                    Await Sleep(m_option_sleep)

                    msg = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")

                    ' InStr returns 0 when the text is absent, and 0 equals Nothing for an
                    ' Integer, so this catches a page without the last-login marker.
                    If InStr(msg, "最終ログイン") = Nothing Then
                        ret = 0 '未ログイン
                    End If

                End If

                If ret = 0 Then
                    Await LoginT()
                    ' ReturnCd 8 or -1 means a login failure and 9 means a timeout. Exit Do skips
                    ' the scraping but still reaches FinishSW and the form close.
                    If ReturnCd = 8 Or ReturnCd = -1 Then
                        errmess = "失敗(ログインエラー)"
                        Exit Do
                    ElseIf ReturnCd = 9 Then
                        errmess = "失敗(IE TimeOut)"
                        Exit Do
                    End If

                    Await Sleep(m_option_sleep)
                End If


                DebugPrint("ClassMonexE::GetIPOPOInfotR:001", "Log.txt")
                Await DispatchByText("a", "株式取引", 1)
                Await EdgeComplete("銘柄を探す", 0, 0)
                Await Sleep(m_option_sleep)

                DebugPrint("ClassMonexE::GetIPOPOInfotR:002", "Log.txt")
                view2.CoreWebView2.Navigate("https://mxp3.monex.co.jp/pc/servlet/ITS/stock/IpoDescList")

                Await EdgeComplete("新規公開株式 銘柄一覧", 0, 0)
                Await Sleep(m_option_sleep)

                msg = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a').length;")
                ' ExecuteScriptAsync returns the length as JSON, so a count such as 12 arrives as
                ' the text "12", which CInt can parse.
                maxindex = CInt(msg)

                For i = 0 To maxindex

                    msg = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & i & "].innerText;")

                    If InStr(msg, "詳細情報") = Nothing Then
                        Continue For
                    End If

                    DebugPrint("ClassMonexE::GetIPOPOInfotR:003", "Log.txt")
                    ' A synthetic click event is dispatched on the anchor instead of navigating to
                    ' its href.
                    Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('a')[" & i & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    Await EdgeComplete("銘柄詳細情報", 0, 0)
                    Await Sleep(m_option_sleep)

                    ' Each security's block starts with a marker line. Breaks go only between
                    ' blocks, so three detail links give three blocks with no leading blank line.
                    If mess = "" Then
                        mess = "■■■"
                    Else
                        mess &= vbCrLf & "■■■"
                    End If

                    html = ConvHTML(Await view2.ExecuteScriptAsync("tbl=document.getElementsByTagName('table')[0];tbl.outerHTML;"))

                    GetTableCells(Me.html, cellText, cellHref, maxrow)

                    ' Row 0 is skipped, and each row from 1 to maxrow becomes "column1,trimmed
                    ' column2"; with maxrow = 2 that adds two lines.
                    For l = 1 To maxrow
                        mess &= vbCrLf & cellText(l, 1) & "," & Trimt(cellText(l, 2))
                    Next

                    ' Returning to the list page and waiting for its title lets index i + 1
                    ' address the next anchor in the same list.
                    view2.GoBack()

                    Await EdgeComplete("新規公開株式 銘柄一覧", 0, 0)
                    Await Sleep(m_option_sleep)

                Next
                ' The Do block runs only once; it is there so that Exit Do can jump to the
                ' cleanup.
                Exit Do
            Loop
        Catch ex As Exception

            DebugPrint("ClassMonexE::GetPositionList R:007", "Log.txt")

            ' Any exception discards partial results, so the caller sees only errmess.
            mess = ""
            errmess = "システムエラー(" & ex.Message & ")"
        End Try
        '------------------------------------------------------------
        FinishSW = 1

        ' By this point FinishSW is 1 on the success, login-failure and exception paths alike.
        DebugPrint("ClassMonexE::GetIPOPOInfotR:008", "Log.txt")

        Try
            ' Errors while stopping or closing are swallowed, so cleanup never throws out of the
            ' function.
            If Form.Visible = True Then
                view2.Stop()
                Form.Close()
            End If
        Catch ex As Exception
        End Try
    End Function
End Class
