' Logs the WebView2 browser out of the kabu.co.jp site, then blanks this account in Accounts and
' resets FinishSWL and Plist. Option Compare Text makes the account match below ignore case.
Option Compare Text

Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2
    Public Async Function logoutT() As Task
        Call DebugPrint("ClassKabucomE2::LogoutT R:000", "Log.txt")

        Try
            ' Without stored credentials the browser steps are skipped, but the account clearing
            ' and reset below still run.
            If m_userid = "" Then Exit Try
            If m_pass = "" Then Exit Try

            If AssignForm("三菱UFJ eスマート", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            If Form.Visible Then

                Dim sHTML As String = Replace(ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), """", "")
                Dim sURL As String = view2.CoreWebView2.Source
                ' Logout goes ahead only when the page is on a .kabu.co.jp address and its body
                ' shows ログアウト.
                If InStr(sURL, ".kabu.co.jp/") = 0 Or InStr(sHTML, "ログアウト") = 0 Then Exit Try

                sURL = cutoff(sURL, "", ".kabu.co.jp/", 1, 0, 0) & ".kabu.co.jp/Members/LogOut.asp"
                view2.CoreWebView2.Navigate(sURL)
                Await EdgeComplete("footer", 0, 0)

                view2.Stop()
                Form.Close()
            End If
        Catch ex As Exception
            Call DebugPrint("ClassKabucomE2::logoutTT R:099", "Log.txt")
        End Try

        If Accounts IsNot Nothing Then
            For i As Integer = 1 To Accounts.Count
                ' Each matching slot is set to an empty string rather than removed, so the list
                ' keeps its length and indices.
                If Accounts(i - 1) = account Then
                    Accounts(i - 1) = ""
                End If
            Next
        End If

        Me.FinishSWL = 1
        Me.Plist = ""
    End Function
End Class
