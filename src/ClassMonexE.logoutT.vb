' Clicks the site's logout link in the embedded browser when credentials are set, then blanks this
' account in Accounts and resets FinishSWL and Plist. Option Compare Text makes the InStr and =
' comparisons here case-insensitive.
Option Compare Text
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms


Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE

    Async Function logoutT() As Task

        DebugPrint("ClassMonexE::LogoutT R:000", "Log.txt")

        Try
            If m_userid = "" Then Exit Try

            If m_pass = "" Then Exit Try


            If AssignForm("マネックス", m_userid, m_pass, m_meigi, Me) Then Await InitializeAsync()

            If Form.Visible Then

                Dim html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))

                html = Replace(html, Chr(34), "")

                ' Logout is skipped unless the page is on monex.co.jp and contains an element
                ' whose text is exactly ログアウト.
                If InStr(view2.CoreWebView2.Source, "monex.co.jp") = 0 Or InStr(html, ">ログアウト<") = 0 Then Exit Try
                Await DispatchByText("a", "ログアウト", 1)
                Await EdgeComplete("", 0, 0)

                view2.Stop()
                Form.Close()

            End If
        Catch ex As Exception

        End Try

        ' Runs even when logout was skipped or threw, since the Catch swallows errors; matches are
        ' blanked rather than removed, so list positions stay fixed.
        If Accounts IsNot Nothing Then
            For i = 1 To Accounts.Count
                If Accounts(i - 1) = account Then Accounts(i - 1) = ""
            Next
        End If
        FinishSWL = 1
        Plist = ""

    End Function

End Class
