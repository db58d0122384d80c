' Logs out of an SBI web session shown in a WebView2 form, then clears that session's account
' state. logoutT returns early when no credentials are stored. Otherwise it may prepare the form
' through AssignForm and InitializeAsync, then runs LogoutSelectedSbiFormT and sets FinishSWL. The
' logout routine keeps clicking the page's logout link until one of three things happens: the
' farewell text appears, the link is gone, or m_option_timeout milliseconds pass.
Option Compare Text
Imports Microsoft.Web.WebView2.Core
Imports System.Threading

Partial Public Class ClassSBIPCE
    Inherits ClassBase
    Implements IClassSbiE

    ' ログアウト
    Public Async Function logoutT() As Task Implements IClassSbiE.logoutT
        DebugPrint("ClassSbiE::LogoutT R:000", "Log.txt")
        ' Without a stored user ID and password there is nothing to log out, and only FinishSWL is
        ' set.
        If m_userid = "" OrElse m_pass = "" Then FinishSWL = 1 : Return
        If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If
        Await LogoutSelectedSbiFormT()
        FinishSWL = 1
    End Function
    Public Async Function LogoutSelectedSbiFormT() As Task
        ' A hidden form skips the browser steps, but the account state below is still cleared.
        If Form.Visible Then
            Dim sw As New Stopwatch()
            sw.Restart()
            ' The timeout is checked only after a click that did not reach the farewell page, so a
            ' missing link ends the loop at once.
            While 1
                html = Await view2.CoreWebView2.ExecuteScriptAsync(
                        "var e=document.querySelector('body');e.outerHTML;")
                If InStr(html, "ActionID=logout", CompareMethod.Text) <> 0 Then
                    Await view2.ExecuteScriptAsync(
                           "document.querySelector('a.slc-nav-link[href*=""ActionID=logout""]').click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                    Dim body As String = Await view2.CoreWebView2.ExecuteScriptAsync(
                    "document.querySelector('body').innerText;")
                    If InStr(body, "SBI証券をご利用いただきありがとうございました。", CompareMethod.Text) <> 0 Then
                        Exit While
                    End If
                Else
                    Exit While
                End If
                If m_option_timeout < sw.ElapsedMilliseconds Then
                    Exit While
                End If
            End While
            view2.Stop()
            ' Clears the browser cache through the DevTools Protocol before the form closes.
            Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
            Form.Close()
        End If
        If Accounts IsNot Nothing Then
            ' Matching entries are blanked rather than removed, so other accounts keep their
            ' indexes. Under Option Compare Text the match ignores case.
            For index = 1 To Accounts.Count
                If Accounts(index - 1) = account Then
                    Accounts(index - 1) = ""
                End If
            Next index
        End If

        Plist = ""
        m_lastSbiProcessLoginAccount = ""
        m_lastSbiProcessFormAccount = ""
    End Function
End Class
