' Drives an embedded WebView2 browser through an account login page. It navigates to the entry URL
' and repeatedly reads the page body as HTML text, looking for known markers. It then fills in the
' credentials or clicks the passkey button, and waits for a logout marker that shows a signed-in
' session. Recoverable pages stop the view, close the form and jump back to RetryLogin. Results go
' out through shared fields: ReturnCd ends as 1 on success and as -1 or 8 on failure, mess holds
' the reason, and FinishSWL is set to 1 at the end. Option Compare Text makes every InStr call
' here case-insensitive, so "username" also matches "UserName".
Option Compare Text

Imports System.Diagnostics
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ClassSBIPCE
    Inherits ClassBase
    Implements IClassSbiE

    ''' <summary>
    ''' 重複ログインを避けるための処理を真似たので泥臭い
    ''' </summary>
    Public Async Function LoginT() As Task

        DebugPrint("ClassSbiE::LoginT R:000", "Log.txt")

        ' Awaited before the form is assigned or any page is loaded. Its counterpart,
        ' RememberCurrentSbiProcessAccount, runs at Exit_Function only when ReturnCd ends as 1.
        Await LogoutLastSbiProcessAccountIfDifferentT()

        ' 口座種別関係ないので仮に"SBI"を使id
        If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then Await InitializeAsync()

' Every retry jumps here, so AssignForm and InitializeAsync run once per call. The ReturnCd reset,
' the already-signed-in check and the navigation repeat on each pass.
RetryLogin:
        ReturnCd = 1
        ' If the visible form already shows a page on the login domain whose body contains
        ' "logout", the session counts as signed in. The method then exits with ReturnCd 1 without
        ' navigating.
        If Form.Visible = True Then
            ' ExecuteScriptAsync returns the script's value JSON-encoded, so the HTML arrives as a
            ' quoted string with escaped quotes and newlines. The markers searched for in this
            ' method contain no quotes, so plain substring checks still find them.
            Dim ret2 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If (InStr(view2.CoreWebView2.Source, "sbisec.co.jp") <> 0) And CompareHTML(ret2, "logout") = True Then
                ReturnCd = 1
                GoTo Exit_Function
            End If
        End If

        DebugPrint("ClassSbiE::LoginT R:001", "Log.txt")
        Dim tgt = "https://login.sbisec.co.jp/login/entry"

        Try

            DebugPrint("ClassSbiE::LoginT R:002", "Log.txt")
            ' Awaited before Navigate because view2.CoreWebView2 is Nothing until the control has
            ' been initialized.
            Await view2.EnsureCoreWebView2Async(Nothing)

            view2.CoreWebView2.Navigate(tgt)
            Await EdgeComplete(確認文)

            html = (Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            ' 再ログイン
            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした") Then
                ' On the service-not-accepted page the view is stopped, and the cache is cleared
                ' with the DevTools Network.clearBrowserCache command, whose parameters are an
                ' empty JSON object. The form is then closed and the whole login restarts. The
                ' same sequence is repeated at each later point where this message can appear.
                DebugPrint("ClassSbiE::LoginT R:XXX-0", "Log.txt")

                view2.Stop()
                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                Me.Close()
                GoTo RetryLogin
            End If

            ' ReturnCd is read right after the page wait. A value of 8 leaves with a system error
            ' message and keeps 8, while 9 is reported as a timeout and turned into -1.
            If ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"
                GoTo Exit_Function
            ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。")
                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
                GoTo Exit_Function
            End If

            Await Sleep(m_option_sleep)

            DebugPrint("ClassSbiE::LoginT R:003", "Log.txt")
            ' One stopwatch serves both polling loops, and it is restarted before each one, so
            ' each loop gets its own m_option_timeout budget. Example: with a timeout of 30000, a
            ' body that never contains "username" ends the first loop after just over 30 s with
            ' ReturnCd -1.
            Dim sw As New Stopwatch
            sw.Restart()
            Dim x = 0

            ' Waits for the login form, for at most m_option_timeout milliseconds.
            Do
                ' This loop reads the page again without a pause between reads. The username check
                ' comes before the timeout check, so a form that appears on the last read still
                ' counts.
                html = (Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                ' 再ログイン
                If InStr(html, "お客さまのご選択されたサービスは受付できませんでした") Then
                    DebugPrint("ClassSbiE::LoginT R:XXX-1", "Log.txt")

                    view2.Stop()
                    Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                    Me.Close()

                    GoTo RetryLogin
                End If


                x = InStr(html, "username")

                If x <> 0 Then
                    DebugPrint("ClassSbiE::LoginT R:003-1", "Log.txt")
                    Exit Do
                ElseIf InStr(html, "同一ブラウザで異なる口座をログインしているため、") Then
                    DebugPrint("ClassSbiE::LoginT R:003-3", "Log.txt")
                    view2.Stop()
                    Me.Close()
                    GoTo RetryLogin
                ElseIf InStr(html, "もう一度ログインしてください") Then
                    DebugPrint("ClassSbiE::LoginT R:003-4", "Log.txt")
                    view2.Stop()
                    Me.Close()
                    GoTo RetryLogin
                ElseIf m_option_timeout < sw.ElapsedMilliseconds Then
                    DebugPrint("ClassSbiE::LoginT R:003-2", "Log.txt")
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。")
                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1
                    GoTo Exit_Function
                End If

            Loop

            html = (Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            ' 再ログイン
            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした") Then
                DebugPrint("ClassSbiE::LoginT R:XXX-2", "Log.txt")

                view2.Stop()
                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                Me.Close()

                GoTo RetryLogin
            End If


            ' Either the form is present and credentials or a passkey are used, or the page must
            ' already show "logout". If neither holds, the site is assumed to be under maintenance
            ' and the method fails with -1.
            If CompareHTML(html, "username") Then

                ' Setting both fields to the literal PASSKEY selects passkey sign-in instead of
                ' typed credentials. The optional chaining in the script makes the click do
                ' nothing if the button is absent.
                If m_userid = "PASSKEY" And m_pass = "PASSKEY" Then
                    Await view2.ExecuteScriptAsync("document.getElementById('pk-btn')?.click();")
                    Await EdgeComplete(確認文)
                    ' Polls every m_option_sleep until the logout element marker appears, or until
                    ' the passkey-unavailable message clears the cache and sends the login back to
                    ' RetryLogin.
                    Do
                        html = (Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                        x = InStr(html, "slc-i-logout")
                        If x <> 0 Then
                            DebugPrint("ClassSbiE::LoginT R:PASSKEY-SUCCESS", "Log.txt")
                            Exit Do
                        ElseIf InStr(html, "選択したパスキーが利用可能かご確認のうえ") Then
                            DebugPrint("ClassSbiE::LoginT R:PASSKEY-FAILED", "Log.txt")
                            view2.Stop()
                            Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                            Me.Close()
                            GoTo RetryLogin
                        End If
                        Await Sleep(m_option_sleep)
                    Loop
                Else
                    ' テキストボックス設定
                    Await view2.ExecuteScriptAsync("document.getElementsByName('username')[0].value=" & JsonConvert.ToString(m_userid) & ";")
                    ' JsonConvert.ToString turns each credential into a double-quoted JavaScript
                    ' string literal with quotes and backslashes escaped, so such characters stay
                    ' part of the value. The username is set the same way on the line above.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('password')[0].value=" & JsonConvert.ToString(m_pass) & ";")
                    ' The click submits the filled form, and EdgeComplete then waits for the
                    ' resulting page before its body is read.
                    Await view2.ExecuteScriptAsync("document.getElementById('pw-btn').click();")
                    Await EdgeComplete(確認文)

                    html = (Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                    ' 再ログイン
                    If InStr(html, "お客さまのご選択されたサービスは受付できませんでした") Then
                        DebugPrint("ClassSbiE::LoginT R:XXX-3", "Log.txt")

                        view2.Stop()
                        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                        Me.Close()

                        GoTo RetryLogin
                    End If

                    ' A login-error page restarts the whole attempt with a cache clear rather than
                    ' failing. This differs from the wrong-credentials message handled in the loop
                    ' below, which ends with -1.
                    If InStr(html, "ログインエラー") Then
                        DebugPrint("ClassSbiE::LoginT R:XXX-4", "Log.txt")

                        view2.Stop()
                        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                        Me.Close()

                        GoTo RetryLogin
                    End If

                    If ReturnCd = 8 Then
                        errmess = "失敗(ログイン timeout)"
                        mess = errmess
                        GoTo Exit_Function
                    ElseIf ReturnCd = 9 Then
                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。")
                        mess = "失敗(Loginタイムアウト)"
                        ReturnCd = -1
                        GoTo Exit_Function
                    End If

                    Await Sleep(m_option_sleep)

                    ' x and the stopwatch are reset so the loop below measures only the wait for
                    ' the signed-in page. x ends holding the position of "logout" in the body.
                    x = 0
                    sw.Restart()

                    Do
                        html = (Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                        ' 再ログイン
                        If InStr(html, "お客さまのご選択されたサービスは受付できませんでした") Then
                            DebugPrint("ClassSbiE::LoginT R:XXX-4", "Log.txt")

                            view2.Stop()
                            Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                            Me.Close()

                            GoTo RetryLogin
                        End If

                        x = InStr(html, "logout")
                        If x <> 0 Then
                            DebugPrint("ClassSbiE::LoginT R:004-1", "Log.txt")
                            Exit Do
                        ElseIf m_option_timeout < sw.ElapsedMilliseconds Then
                            DebugPrint("ClassSbiE::LoginT R:004-2", "Log.txt")
                            DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。")
                            mess = "失敗(Loginタイムアウト)"
                            ReturnCd = -1
                            GoTo Exit_Function
                        ElseIf InStr(html, "未登録のデバイスです") Or InStr(html, "認証コードを入力してください") Then
                            DebugPrint("ClassSbiE::LoginT R:005-3", "Log.txt")
                            DebugMsgBox("恐れ入りますが、デバイス登録処理を手作業でお願い致します。")
                            ' Keeps polling while the registration prompt or the completion text
                            ' is on the page. The first body showing neither is taken as the end
                            ' of manual registration: FinishEdgeEnvResult is set to 1 and the
                            ' outer loop resumes.
                            Do
                                Try

                                    html = (Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                                    If InStr(html, "お客さまのご選択されたサービスは受付できませんでした") Then
                                        DebugPrint("ClassSbiE::LoginT R:XXX-5", "Log.txt")

                                        view2.Stop()
                                        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                                        Me.Close()

                                        GoTo RetryLogin
                                    End If
                                    If InStr(html, "未登録のデバイスです") > 0 Or InStr(html, "認証コードを入力してください") > 0 Then
                                        Await Sleep(m_option_sleep)
                                    ElseIf InStr(html, "デバイス認証が完了") > 0 Or InStr(html, "一定期間経過時") > 0 Then
                                        Await Sleep(m_option_sleep)
                                    Else
                                        Await EdgeComplete(確認文)

                                        html = (Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                                        Await Sleep(m_option_sleep)

                                        FinishEdgeEnvResult = 1
                                        Exit Do
                                    End If

                                Catch ex As Exception
                                    DebugPrint("ClassSbiE::LoginT R:005-4", "Log.txt")
                                    ' Any exception while reading the page during manual
                                    ' registration restarts the login instead of reaching the
                                    ' outer Catch.
                                    GoTo RetryLogin
                                End Try
                            Loop
                        End If

                        html = (Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                        If InStr(html, "お客さまのご選択されたサービスは受付できませんでした") Then
                            DebugPrint("ClassSbiE::LoginT R:XXX-6", "Log.txt")

                            view2.Stop()
                            Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                            Me.Close()

                            GoTo RetryLogin
                        End If

                        ' Wrong credentials end the attempt with -1, because a retry would submit
                        ' the same m_userid and m_pass again.
                        If InStr(html, "ユーザーネーム又はパスワードが正しくありません") > 0 Then

                            DebugMsgBox("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。")
                            DebugPrint("ClassSbiE::LoginT R:005-6", "Log.txt")
                            mess = "失敗(Login認証エラー)"
                            ReturnCd = -1
                            GoTo Exit_Function
                        ElseIf InStr(html, "サービス停止のお知らせ") Then
                            DebugMsgBox("サービス停止のため正常にログインできませんでした。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle))
                            DebugPrint("ClassSbiE::LoginT R:005-7", "Log.txt")
                            mess = "失敗(サービス停止)"
                            ReturnCd = -1
                            GoTo Exit_Function

                        End If

                    Loop

                    If x = 0 Then
                        DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。")
                        DebugPrint("ClassSbiE::LoginT R:005-8", "Log.txt")
                        mess = "システムエラー(ログイン)"
                        ReturnCd = -1
                        GoTo Exit_Function
                    End If
                    ' Reached after the loop exits on the logout marker, which marks the
                    ' typed-credential path as successful.
                    ReturnCd = 1
                End If
            ElseIf InStr(html, "logout") = 0 Then
                mess = "失敗(メンテナンス中の可能性あり)"
                ReturnCd = -1
                GoTo Exit_Function
            End If

            ' The notice page is skipped by clicking its button, and html is read again, so the
            ' check below tests the page shown after the click.
            If InStr(html, "重要なお知らせ") Then
                Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#skipMsg > button').click();")
                Await EdgeComplete(確認文)
                Await Sleep(m_option_sleep)
                html = (Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            End If

            ' Checked again after the optional notice skip, since the page shown after the click
            ' can also be the service-not-accepted page.
            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした") Then
                DebugPrint("ClassSbiE::LoginT R:XXX-7", "Log.txt")

                view2.Stop()
                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                Me.Close()

                GoTo RetryLogin
            End If

        Catch ex As Exception
            ' Any exception from navigation, script calls or waits lands here. ReturnCd 8 and the
            ' exception text in mess then pass through Exit_Function without the account being
            ' recorded.
            DebugPrint("ClassSbiE::LoginT R:008", "Log.txt")
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"

        End Try

Exit_Function:
        ' RememberCurrentSbiProcessAccount runs only for ReturnCd 1, which includes the early exit
        ' when the form already showed a signed-in page.
        If ReturnCd = 1 Then
            RememberCurrentSbiProcessAccount()
        End If

        DebugPrint("ClassSbiE::LoginT R:009", "Log.txt")
        ' FinishSWL is set to 1 on every path that reaches this label, whether it arrives by GoTo
        ' on success or failure or by falling through from the Catch.
        FinishSWL = 1

    End Function

End Class
