' Logs an SBI web session out in a WebView2 form and then clears this object's record of the
' account. logoutT first assigns and initializes a form when both credentials are set, then calls
' LogoutSelectedSbiFormT. It sets FinishSWL to 1 whether or not credentials exist.
Option Compare Text
Imports System.Threading
Imports Microsoft.VisualBasic.CompilerServices
Imports Newtonsoft.Json
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core

Partial Public Class ClassSBIPCE
    Inherits ClassBase
    Implements IClassSbiE

    Public Async Function logoutT() As Task Implements IClassSbiE.logoutT
        DebugPrint("ClassSbiE::LogoutT R:000", "Log.txt")
        ' No logout is attempted unless both stored credentials are non-empty.
        If m_userid <> "" AndAlso m_pass <> "" Then
            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If
            Await LogoutSelectedSbiFormT()
        End If
        FinishSWL = 1
    End Function

    Public Async Function LogoutSelectedSbiFormT() As Task
        If Form.Visible Then
            Dim sw As New Stopwatch
            sw.Restart()
            Dim body As String
            Do
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' With no logout link left on the page, the loop ends at once and skips its
                ' timeout and message checks.
                If InStr(html, "ActionID=logout", CompareMethod.Text) = 0 Then Exit Do

                Await view2.ExecuteScriptAsync(
                    "document.querySelector('a.slc-nav-link[href*=""ActionID=logout""]').click();"
                )
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                ' The loop repeats until this text holds the thank-you message or more than
                ' m_option_timeout milliseconds have elapsed.
                body = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
            Loop While InStr(body, "SBI証券をご利用いただきありがとうございました。", CompareMethod.Text) = 0 AndAlso m_option_timeout >= sw.ElapsedMilliseconds

            view2.Stop()
            Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync(
                "Network.clearBrowserCache", "{}"
            )

            Form.Close()
        End If
        If Not Accounts Is Nothing Then
            For n = 1 To Accounts.Count
                ' Matching entries are blanked, not removed, so the list keeps its count and
                ' positions.
                If Accounts(n - 1) = account Then
                    Accounts(n - 1) = ""
                End If
            Next
        End If
        Plist = ""
        m_lastSbiProcessLoginAccount = ""
        m_lastSbiProcessFormAccount = ""
    End Function

End Class
