' Logs the stored account out through the embedded browser when credentials exist, then always
' resets the per-account state. Option Compare Text makes string comparisons here
' case-insensitive.
Option Compare Text

Imports Newtonsoft.Json

Partial Public Class ClassNomuraE
    Inherits ClassBase
    Implements IClassNomuraE

    ''' <summary>
    ''' If either the user id or the password is empty, the browser steps are skipped, but the
    ''' account cleanup at the end still runs.
    ''' </summary>
    Public Async Function logoutT() As Task
        Me.DebugPrint("ClassNomuraE::LogoutT R:000", "Log.txt")
        Try
            'ログイン情報がなければ終了
            If m_userid = "" Then
            ElseIf m_pass = "" Then
            Else
                If AssignForm("野村", m_userid, m_pass, m_meigi, Me) Then
                    '初期化
                    Await InitializeAsync()
                End If
                If Form.Visible Then
                    Dim bodyHtml = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")
                    Dim s1 = Replace(ConvHTML(bodyHtml), """", "")
                    Dim url As String = ""
                    url = view2.CoreWebView2.Source
                    'ログインページ
                    If InStr(s1, "rmfCmnCauSysLgoAction.do", CompareMethod.Text) Then
                        Await DispatchByText("a", "ログアウト", 1)
                        '確実に閉じる
                        Await EdgeComplete("", 0, 0)
                        Await Sleep(m_option_sleep)
                        view2.Stop()
                        Form.Close()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        ' Exceptions above are swallowed, so this cleanup runs regardless. Matching entries are
        ' blanked rather than removed, so the list keeps its count and positions.
        If Accounts IsNot Nothing Then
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
