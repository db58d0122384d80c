' Signs the current account out through a WebView2 form when credentials are set by clicking a
' navigation link, waiting, then closing the form; it then blanks matching Accounts entries and
' resets FinishSWL and Plist.
Option Compare Text

Partial Public Class ClassMizuhoE
    Inherits ClassBase

    Public Async Function logoutT() As Task
        DebugPrint("ClassMizuhoE::LogoutT R:000", "Log.txt")
        If m_userid <> "" AndAlso m_pass <> "" Then
            If AssignForm("みずほ", m_userid, m_pass, m_meigi, Me) Then Await InitializeAsync()
            If Form.Visible Then
                ' Any failure in the click sequence is swallowed, which also skips Stop and Close.
                Try
                    Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('.head-nav > ul.navlink.visible-lm > li:nth-child(3) > a').click();")
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                    view2.Stop()
                    Form.Close()
                Catch ex As Exception
                End Try
            Else
                view2.Stop()
                Form.Close()
            End If
        End If
        If Accounts IsNot Nothing Then
            ' Matching entries are blanked rather than removed, so Accounts keeps its count.
            For i As Integer = 1 To Accounts.Count
                If Accounts(i - 1) = account Then
                    Accounts(i - 1) = ""
                End If
            Next
        End If

        FinishSWL = 1
        Plist = ""
    End Function

End Class
