Option Compare Text
Option Strict Off
Option Explicit On

Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2

    ''' <summary>
    ''' Logs in at the member login page of s10.kabu.co.jp and waits for the member page (マイページ).
    ''' ReturnCd ends as 1 on success, 9 with mess on a refused user id or password, 8 with mess on a
    ''' timeout or a system error, the values that the jobs read after it.
    ''' </summary>
    Public Async Function LoginT() As Task
        DebugPrint("ClassKabucomE2::LoginT R:000", "Log.txt")

        If AssignForm("三菱UFJ eスマート", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If

        ReturnCd = 1
        Try
            ' A member page that is already shown is used as it is.
            If Form.Visible Then
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
                If InStr(view2.CoreWebView2.Source, ".kabu.co.jp/") > 0 And InStr(html, "SearchWord") > 0 And InStr(html, "ログアウト") > 0 Then GoTo Exit_Function
            End If

            DebugPrint("ClassKabucomE2::LoginT R:001", "Log.txt")
            view2.CoreWebView2.Navigate("https://s10.kabu.co.jp/Members/Login.asp")
            Await EdgeComplete("お客様ログイン画面", 0, 0)
            If ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"
                GoTo Exit_Function
            End If

            DebugPrint("ClassKabucomE2::LoginT R:002", "Log.txt")
            Await view2.ExecuteScriptAsync("document.getElementsByName('LoginId')[0].value=" & Newtonsoft.Json.JsonConvert.SerializeObject(m_userid) & ";" &
                                           "document.getElementsByName('LoginPassword')[0].value=" & Newtonsoft.Json.JsonConvert.SerializeObject(m_pass) & ";" &
                                           "document.getElementsByName('LoginButton')[0].click();")

            ' Waits for the member page or the login page's error text, for m_option_timeout ms.
            Dim sw As New Stopwatch
            sw.Restart()
            Do
                Await Sleep(500)
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
                If InStr(html, "SearchWord") > 0 And InStr(html, "ログアウト") > 0 Then
                    ReturnCd = 1
                    Exit Do
                ElseIf InStr(html, "ログインIDまたはパスワードが違います") > 0 Then
                    DebugPrint("ClassKabucomE2::LoginT R:003", "Log.txt")
                    mess = "失敗(Login認証エラー)"
                    ReturnCd = 9
                    Exit Do
                ElseIf m_option_timeout < sw.ElapsedMilliseconds Then
                    DebugPrint("ClassKabucomE2::LoginT R:004", "Log.txt")
                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = 8
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            DebugPrint("ClassKabucomE2::LoginT R:099 " & ex.Message, "Log.txt")
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
        End Try

Exit_Function:
        FinishSWL = 1
    End Function
End Class
