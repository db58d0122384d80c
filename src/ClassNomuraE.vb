' Drives a sign-in in an embedded WebView2 browser and reports the outcome through shared fields
' instead of a return value. ReturnCd ends as 1 on success and -1 on a login failure. It ends as 8
' or 9 when EdgeComplete or an exception reports a system error or timeout. The user text is in
' mess, or errmess for exceptions. The page is inspected only by reading the body's outerHTML and
' searching it for markers. The logout button "btn-hd-logout" is the sign that the session is
' logged in. With Option Compare Text, InStr and the "PASSKEY" tests ignore case.
Option Compare Text
Imports Newtonsoft.Json
Partial Public Class ClassNomuraE
    Inherits ClassBase
    Implements IClassNomuraE

    ''' <summary>
    ''' Callers must read ReturnCd, mess and errmess after awaiting this. FinishSWL is set to 1 at
    ''' Exit_Function, which every path reaches.
    ''' </summary>
    Public Async Function LoginT() As Task
        DebugPrint("ClassNomuraE::LoginT R:000", "Log.txt")
        ' InitializeAsync runs only when AssignForm returns True. Otherwise the existing form and
        ' view2 are reused.
        If AssignForm("野村", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If
        ' Defaults to success, so an already logged-in session, or a login page that shows the
        ' logout marker, needs no further assignment.
        ReturnCd = 1
        Dim html As Object
        ' If the visible page already carries the logout marker, navigation and login are skipped
        ' entirely.
        If Form.Visible Then
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            Dim url = view2.CoreWebView2.Source
            If CompareHTML(html, "btn-hd-logout") Then
                ReturnCd = 1
                GoTo Exit_Function
            End If
        End If
        DebugPrint("ClassNomuraE::LoginT R:001", "Log.txt")
        Dim loginurl As Object
        ' loginType=0 pairs with the btnCd/kuzNo fields filled below. loginType=1 pairs with the
        ' user_id field.
        If m_isAccount Then
            loginurl = "https://hometrade.nomura.co.jp/web/rmfIndexWebAction.do?loginType=0"
        Else
            loginurl = "https://hometrade.nomura.co.jp/web/rmfIndexWebAction.do?loginType=1"
        End If
        Try
            DebugPrint("ClassNomuraE::LoginT R:002", "Log.txt")
            view2.CoreWebView2.Navigate(loginurl)

            Await Sleep(m_option_sleep)
            'ログイン画面が起動するまで待つ
            Await EdgeComplete(確認文, 0, 0)
            ' ReturnCd here is whatever EdgeComplete left. Only 8 and 9 stop the login; other
            ' values continue.
            If ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"
                GoTo Exit_Function
            End If

            If ReturnCd = 9 Then
                mess = "Timeout(Login画面表示)"
                GoTo Exit_Function
            End If

            DebugPrint("ClassNomuraE::LoginT R:003", "Log.txt")

            Dim loginhtml As Object = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' Both fields must equal PASSKEY. Under text comparison, "passkey" or "PassKey" also
            ' qualify.
            Dim isPasskey As Boolean = m_userid = "PASSKEY" And m_pass = "PASSKEY"
            ' And binds tighter than Or, so this reads: the password page, or passkey mode with
            ' the passkey button present.
            If CompareHTML(loginhtml, "passwd1") Or isPasskey And CompareHTML(loginhtml, "fidoAuthDisplay") Then
                '次のパスワード入力画面表示
                If isPasskey Then
                    'パスキーで認証
                    Dim passkeyReady = False
                    ' Polls 11 times (0 to 10), sleeping m_option_sleep after each miss. The
                    ' longest wait is about 11 × m_option_sleep.
                    For i = 0 To 10
                        ' ExecuteScriptAsync returns JSON, so the result arrives quoted as "1".
                        ' InStr tolerates the quotes where equality would not.
                        txt = Await view2.ExecuteScriptAsync("var e=document.getElementById('fidoAuthDisplay'); e && !e.disabled ? '1' : '0';")
                        If InStr(txt, "1") > 0 Then
                            passkeyReady = True
                            Exit For
                        End If
                        Await Sleep(m_option_sleep)
                    Next
                    If passkeyReady = False Then
                        DebugMsgBox("パスキーでのログインに失敗しました", MsgBoxStyle.OkOnly, "")
                        mess = "失敗(パスキーでのログイン)"
                        ReturnCd = -1
                        GoTo Exit_Function
                    End If
                    Await view2.ExecuteScriptAsync("document.getElementById('fidoAuthDisplay').click();")
                    Try
                        ' This loop has no count limit. It ends on the logout marker, on a failure
                        ' phrase, or on an exception.
                        While True
                            Await Sleep(m_option_sleep)
                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            Dim next_url = view2.CoreWebView2.Source
                            If CompareHTML(html, "btn-hd-logout") Or InStr(html, "ログアウト") > 0 Then
                                'ログイン成功
                                Exit Try
                            End If

                            ' The one-time-password page is tested before the failure phrases.
                            ' Such a page that also contains "エラー" or "キャンセル" keeps the loop
                            ' waiting.
                            If InStr(next_url, "rmfCmnCauOtpLgiInitAction.do") > 0 Or InStr(html, "ワンタイムパスワード認証") > 0 Then
                                'ワンタイムパスワード認証画面の場合は待ち続ける
                            ElseIf InStr(html, "パスキーでのログインに失敗") > 0 Or
                                   InStr(html, "パスキー認証に失敗") > 0 Or
                                   InStr(html, "キャンセル") > 0 Or
                                   InStr(html, "エラー") > 0 Then
                                'ログイン失敗
                                DebugMsgBox("パスキーでのログインに失敗しました", MsgBoxStyle.OkOnly, "")
                                mess = "失敗(パスキーでのログイン)"
                                ReturnCd = -1
                                GoTo Exit_Function
                            End If
                        End While
                    Catch ex As Exception
                        DebugMsgBox("パスキーでのログインに失敗しました", MsgBoxStyle.OkOnly, "")
                        mess = "失敗(パスキーでのログイン)"
                        ReturnCd = -1
                        GoTo Exit_Function
                    End Try
                Else
                    If m_isAccount Then
                        ' JsonConvert.ToString wraps each value as a quoted, escaped JavaScript
                        ' literal. For "123-4567890", btnCd gets "123" and kuzNo gets "4567890",
                        ' because Mid from 5 skips the fourth character.
                        Await view2.ExecuteScriptAsync("document.getElementsByName('btnCd')[0].value=" & JsonConvert.ToString(Left(m_userid, 3)) & ";")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('kuzNo')[0].value=" & JsonConvert.ToString(Mid(m_userid, 5)) & ";")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('gnziLoginPswd')[0].value=" & JsonConvert.ToString(m_pass) & ";")
                    Else
                        Await view2.ExecuteScriptAsync("document.getElementsByName('user_id')[0].value=" & JsonConvert.ToString(m_userid) & ";")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('gnziLoginPswd')[0].value=" & JsonConvert.ToString(m_pass) & ";")
                    End If

                    'ログインを押す
                    Await view2.ExecuteScriptAsync("document.querySelector('.btn-proceed.apl-js-buttondisable-tmx').click();")
                    Await EdgeComplete(確認文, 0, 0)

                    'パスワード入力
                    Await Sleep(m_option_sleep)

                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                    If Not (CompareHTML(html, "btn-hd-logout")) Then
                        ' While the additional-authentication page is shown, the body is re-read
                        ' each sleep. FinishEdgeEnvResult is set to 1 once that text disappears.
                        If InStr(html, "ログイン追加認証") > 0 Then
                            Do
                                Try
                                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                                    If InStr(html, "ログイン追加認証") > 0 Then
                                        Await Sleep(m_option_sleep)
                                    Else
                                        FinishEdgeEnvResult = 1
                                        Exit Do
                                    End If
                                Catch ex As Exception
                                    Sleep(m_option_sleep)
                                End Try
                            Loop
                            ' Reaching the logout marker after extra authentication counts as
                            ' success. Otherwise control falls into the failure checks below.
                            If CompareHTML(html, "btn-hd-logout") Then ReturnCd = 1 : GoTo Exit_Function
                        End If
                        ' The wrong-credentials text gets its own message. Any other page without
                        ' the logout marker is reported as a generic login error.
                        If InStr(html, "ユーザーネーム又はパスワードが正しくありません") > 0 Then
                            DebugMsgBox("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                            mess = "失敗(Login認証エラー)"
                            ReturnCd = -1
                        Else
                            mess = "システムエラー(ログイン)"
                            ReturnCd = -1
                        End If
                        GoTo Exit_Function
                    Else
                        ReturnCd = 1
                    End If
                End If
            Else
                ' Neither login form was found. It is a failure only when no logout marker is
                ' present; otherwise ReturnCd stays 1.
                If InStr(loginhtml, "btn-hd-logout") = 0 Then
                    mess = "失敗(メンテナンス中の可能性あり)"
                    ReturnCd = -1
                End If
            End If

        Catch ex As Exception
            DebugPrint("ClassNomuraE::LoginT R:004", "Log.txt")
            ' Exceptions go to errmess, not mess, and fall through to Exit_Function.
            ReturnCd = 8
            errmess = "システムエラー(" + ex.Message + ")"
        End Try
Exit_Function:
        DebugPrint("ClassNomuraE::LoginT R:005", "Log.txt")
        FinishSWL = 1
        Return
    End Function

End Class
