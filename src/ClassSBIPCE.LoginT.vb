' Signs one account in through a WebView2 page by reading the page body and matching fixed
' phrases, with no form fields or API results to check. LoginT prepares the form, then works
' through labelled loops: RetryLogin restarts the attempt, WaitLoginPage waits for the login form,
' WaitNextPageEx0 and WaitNextPage1 wait after a passkey or password submit, and WaitDeviceEnd
' waits while a device check is done by hand. At every stage the "service could not be accepted"
' text stops the page, clears the cache, closes and restarts. The outcome is left in the shared
' fields ReturnCd and mess, and RememberCurrentSbiProcessAccount runs only on success. Option
' Compare Text makes = comparisons, and InStr calls without a compare argument, ignore case.
Option Compare Text


Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json

Partial Public Class ClassSBIPCE
    Inherits ClassBase
    Implements IClassSbiE

    ''' <summary>
    ''' Signs in through the embedded browser. Each GoTo RetryLogin restarts the attempt: the page
    ''' is checked for a signed-in state and, if none is found, the login page is loaded again.
    ''' ReturnCd ends as 1 on success and as -1 or 8 on failure.
    ''' </summary>
    Public Shadows Async Function LoginT() As Task Implements IClassSbiE.LoginT
        DebugPrint("ClassSbiE::LoginT R:000", "Log.txt")

        Await LogoutLastSbiProcessAccountIfDifferentT()

        '.io.navigateを使用してログイン画面表示
        If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) = True Then
            '----- ログイン処理 -----------------------------------------
            Await InitializeAsync()
        End If
' The label comes after the AssignForm and InitializeAsync step, so a restart reuses the existing
' view2 and does not set the form up again.
RetryLogin:
        ' Assumes success, so that a page already showing a signed-in state leaves with 1 and
        ' no new navigation. This holds on the first pass and on every retry through RetryLogin.
        ReturnCd = 1
        '----- 実行ログを記載
        If Form.Visible = True Then '.WebとHTMLを使う場合に、サイレントモードだと下記の処理が実行してしまうのを防ぐ
            ' ExecuteScriptAsync returns the script's last expression as JSON, so s holds a
            ' quoted, escaped copy of the body. Substring tests still match for phrases without
            ' quotes or backslashes.
            Dim s As Object = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' And, not AndAlso, evaluates both sides, so CompareHTML runs even when the current
            ' URL is on another site. A signed-in state needs both the site's domain in the URL
            ' and "logout" in the body.
            If InStr(view2.CoreWebView2.Source, "sbisec.co.jp", CompareMethod.Text) <> 0 And CompareHTML(s, "logout") Then
                ReturnCd = 1

                GoTo Exit_Function
            End If
        End If

        DebugPrint("ClassSbiE::LoginT R:001", "Log.txt")

        Dim url As String = "https://login.sbisec.co.jp/login/entry"

        Try '全体をtry
            Dim x As Object

            DebugPrint("ClassSbiE::LoginT R:002", "Log.txt")

            ' Awaited so CoreWebView2 exists before Navigate. Navigate only starts the load, which
            ' is why every later check polls the body instead of trusting the page to be ready.
            Await view2.EnsureCoreWebView2Async()
            view2.CoreWebView2.Navigate(url)

            Await EdgeComplete(確認文, 0, 0)
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' The first of the repeated rejection checks. Each of them does the same four steps,
            ' stop, clear cache, Close, restart, at a different stage of the flow.
            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                DebugPrint("ClassSbiE::LoginT R:XXX-0", "Log.txt")
                view2.Stop()
                ' Clears the DevTools network cache so the retry through RetryLogin fetches the
                ' pages afresh.
                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                Close()
                GoTo RetryLogin
            End If
            ' ReturnCd was set to 1 at RetryLogin, so an 8 or 9 here was set by a call made since
            ' then. A 9 becomes -1 with a timeout message, and an 8 leaves as it is.
            If ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"
                GoTo Exit_Function
            ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
                GoTo Exit_Function
            End If

            Await Sleep(m_option_sleep)
            DebugPrint("ClassSbiE::LoginT R:003", "Log.txt")
            ' sw times only the wait for the login form. It is restarted before the post-submit
            ' wait, so each stage gets its own m_option_timeout budget.
            Dim sw As New Stopwatch()
            sw.Restart()

            ' x is an Object holding the Integer position returned by InStr, where 0 means not
            ' found.
            x = 0
WaitLoginPage:
            ' Each pass reads the body again with no Sleep between passes, so the loop spins on
            ' script round trips until a phrase appears or the deadline passes.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                DebugPrint("ClassSbiE::LoginT R:XXX-1", "Log.txt")
                view2.Stop()
                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                Close()
                GoTo RetryLogin
            End If
            ' "username" anywhere in the body, in any case, ends the wait and falls through to the
            ' checks below. The form path and the passkey path are chosen there.
            x = InStr(html, "username", CompareMethod.Text)
            If x <> 0 Then
                '-----------------------------------------
                'ログイン前にログインしている表示がされるとき
                '-----------------------------------------
                DebugPrint("ClassSbiE::LoginT R:003-1", "Log.txt")
            ElseIf InStr(html, "同一ブラウザで異なる口座をログインしているため、", CompareMethod.Text) <> 0 Then
                '-----------------------------------------
                '同一ブラウザで異なる口座に接続している
                '-----------------------------------------
                DebugPrint("ClassSbiE::LoginT R:003-3", "Log.txt")
                ' A session for a different account in the same browser is closed and retried
                ' without clearing the cache, unlike the rejection case.
                view2.Stop()
                Close()
                GoTo RetryLogin
            ElseIf InStr(html, "もう一度ログインしてください", CompareMethod.Text) <> 0 Then
                '-----------------------------------------
                'パスワード変更でブラウザセッションが無効になった
                '-----------------------------------------
                DebugPrint("ClassSbiE::LoginT R:003-4", "Log.txt")
                view2.Stop()
                Close()
                GoTo RetryLogin
            Else
                ' The deadline for the login form is m_option_timeout milliseconds from the
                ' restart above. Past it, the attempt fails with -1.
                If m_option_timeout < sw.ElapsedMilliseconds Then
                    DebugPrint("ClassSbiE::LoginT R:003-2", "Log.txt")

                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")

                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1
                    GoTo Exit_Function
                End If
                GoTo WaitLoginPage
            End If

            ' The body is read once more after the wait loop, so the branch below sees the page as
            ' it is now and not as it was when the loop matched.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                DebugPrint("ClassSbiE::LoginT R:XXX-2", "Log.txt")
                view2.Stop()
                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                Close()
                GoTo RetryLogin
            End If

            ' With the username field present, the passkey or password path runs. Otherwise the
            ' page must already show "logout", or the attempt fails as possible maintenance.
            If CompareHTML(html, "username") Then
                'レキダイパスキーかチェック。
                ' Under Option Compare Text this match ignores case, so "passkey" for both
                ' values also selects the passkey path.
                If m_userid = "PASSKEY" And m_pass = "PASSKEY" Then
                    ' The ?. operator skips the click when no pk-btn element exists, so a missing
                    ' button raises no script error and the loop below just keeps polling.
                    Await view2.ExecuteScriptAsync("document.getElementById('pk-btn')?.click();")
                    Await EdgeComplete(確認文, 0, 0)
' This loop has no stopwatch check. It ends only on the signed-in marker, which jumps to the
' notice handling, or on the passkey failure text, which restarts.
WaitNextPageEx0:
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    x = InStr(html, "slc-i-logout", CompareMethod.Text)
                    If x <> 0 Then
                        'レキダイパスキー用
                        'ログインに成功した時は次の処理へ行く
                        DebugPrint("ClassSbiE::LoginT R:PASSKEY-SUCCESS", "Log.txt")
                        GoTo WaitNextPage
                    Else
                        x = InStr(html, "選択したパスキーが利用可能かご確認のうえ", CompareMethod.Text)
                        If x <> 0 Then
                            'レキダイパスキー用
                            '駄目なパスキーを選ばされたときはログインページを閉じる
                            DebugPrint("ClassSbiE::LoginT R:PASSKEY-FAILED", "Log.txt")
                            view2.Stop()
                            Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                            Close()
                            GoTo RetryLogin
                        Else
                            Await Sleep(m_option_sleep)
                            GoTo WaitNextPageEx0
                        End If
                    End If
                Else
                    '----- ユーザーネームを設定 ------------------------
                    Await view2.ExecuteScriptAsync("document.getElementsByName('username')[0].value=" & JsonConvert.SerializeObject(m_userid) & ";")
                    '----- パスワードを設定 ----------------------------
                    Await view2.ExecuteScriptAsync("document.getElementsByName('password')[0].value=" & JsonConvert.SerializeObject(m_pass) & ";")
                    '----- ログインボタンを押す -----------------------
                    Await view2.ExecuteScriptAsync("document.getElementById('pw-btn').click();")
                    ' The id and password were written as JsonConvert.SerializeObject literals,
                    ' which are quoted and escaped, so a quote in either value cannot end the
                    ' injected script early.
                    Await EdgeComplete(確認文, 0, 0)

                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                        DebugPrint("ClassSbiE::LoginT R:XXX-3", "Log.txt")
                        view2.Stop()
                        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                        Close()
                        GoTo RetryLogin
                    End If

                    ' A login error page is not reported. It is retried through RetryLogin after
                    ' the cache is cleared.
                    If InStr(html, "ログインエラー", CompareMethod.Text) = 0 Then
                        '次の画面へ
                    Else
                        DebugPrint("ClassSbiE::LoginT R:XXX-4", "Log.txt")
                        view2.Stop()
                        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                        Close()
                        GoTo RetryLogin
                    End If

                    ' Same 8/9 mapping as after the first navigation, except that an 8 here also
                    ' fills errmess.
                    If ReturnCd = 8 Then
                        errmess = "失敗(ログイン timeout)"
                        mess = errmess

                        GoTo Exit_Function
                    ElseIf ReturnCd = 9 Then
                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                        mess = "失敗(Loginタイムアウト)"
                        ReturnCd = -1
                        GoTo Exit_Function
                    End If

                    ' The stopwatch restarts after the pause. With m_option_timeout at 30000, the
                    ' form wait and the post-submit wait may each take up to about 30 seconds.
                    Await Sleep(m_option_sleep)

                    x = 0
                    sw.Restart()
WaitNextPage1:
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                        DebugPrint("ClassSbiE::LoginT R:XXX-4", "Log.txt")
                        view2.Stop()
                        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                        Close()
                        GoTo RetryLogin
                    End If

                    ' The match ignores case and finds "logout" inside longer markers too. A hit
                    ' leaves the loop with x nonzero, so the x = 0 check below is passed.
                    x = InStr(html, "logout", CompareMethod.Text)
                    If x <> 0 Then
                        DebugPrint("ClassSbiE::LoginT R:004-1", "Log.txt")
                    ElseIf m_option_timeout < sw.ElapsedMilliseconds Then
                        DebugPrint("ClassSbiE::LoginT R:004-2", "Log.txt")

                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")

                        mess = "失敗(Loginタイムアウト)"
                        ReturnCd = -1
                        GoTo Exit_Function
                    Else
                        ' Or here is bitwise on the two positions, which are never negative. For
                        ' example 0 Or 57 gives 57, which is True, and only 0 Or 0 is False. With
                        ' no compare argument, Option Compare Text applies.
                        If InStr(html, "未登録のデバイスです") Or InStr(html, "認証コードを入力してください") Then
                            DebugPrint("ClassSbiE::LoginT R:005-3", "Log.txt")

                            DebugMsgBox("恐れ入りますが、デバイス登録処理を手作業でお願い致します。", vbOKOnly, "")

                            Try
' While either device-warning phrase or either registration phrase shows, the loop sleeps and
' polls again. It has no deadline, so it waits for the user to finish by hand.
WaitDeviceEnd:
                                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                                If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                                    DebugPrint("ClassSbiE::LoginT R:XXX-5", "Log.txt")
                                    view2.Stop()
                                    Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                                    Close()
                                    GoTo RetryLogin
                                End If

                                '-----------------------------------------
                                '①未登録デバイスの警告画面の場合
                                '-----------------------------------------
                                If InStr(html, "未登録のデバイスです", CompareMethod.Text) > 0 Or InStr(html, "認証コードを入力してください", CompareMethod.Text) > 0 Then
                                    Await Sleep(m_option_sleep)
                                    GoTo WaitDeviceEnd
                                End If
                                '-----------------------------------------
                                '②デバイス登録画面の場合(未登録の警告表示を見過ごした)
                                '-----------------------------------------
                                If InStr(html, "デバイス認証が完了", CompareMethod.Text) > 0 Or InStr(html, "一定期間経過時", CompareMethod.Text) > 0 Then
                                    Await Sleep(m_option_sleep)
                                    GoTo WaitDeviceEnd
                                End If
                                '-----------------------------------------
                                '③それ以外は処理待ちに入る
                                '-----------------------------------------
                                Await EdgeComplete(確認文, 0, 0)

                                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")


                                Await Sleep(m_option_sleep) '追加

                                FinishEdgeEnvResult = 1

                            Catch ex As Exception
                                ' An exception inside the device wait restarts the attempt instead
                                ' of reaching the outer Catch, which would end with ReturnCd 8.
                                DebugPrint("ClassSbiE::LoginT R:005-4", "Log.txt")
                                GoTo RetryLogin
                            End Try
                        End If

                        ' Reached after the device wait, or straight away when no device phrase
                        ' showed. The stopwatch was not restarted, so time spent on the device
                        ' check counts against the same post-submit deadline.
                        html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                        If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                            DebugPrint("ClassSbiE::LoginT R:XXX-6", "Log.txt")
                            view2.Stop()
                            Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                            Close()
                            GoTo RetryLogin
                        End If
                        ' Wrong credentials end the attempt with -1 rather than a retry, since
                        ' retrying would submit the same values again.
                        If InStr(html, "ユーザーネーム又はパスワードが正しくありません", CompareMethod.Text) > 0 Then
                            DebugMsgBox("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。", vbOKOnly, "")

                            DebugPrint("ClassSbiE::LoginT R:005-6", "Log.txt")
                            mess = "失敗(Login認証エラー)"
                            ReturnCd = -1
                            GoTo Exit_Function
                        ElseIf InStr(html, "サービス停止のお知らせ", CompareMethod.Text) Then
                            DebugMsgBox("サービス停止のため正常にログインできませんでした。", vbCritical Or CType(&H40000, MsgBoxStyle), "")

                            DebugPrint("ClassSbiE::LoginT R:005-7", "Log.txt")
                            mess = "失敗(サービス停止)"
                            ReturnCd = -1
                            GoTo Exit_Function
                        Else
                            ' Neither error phrase is present, so polling resumes, and the
                            ' deadline is checked again on the next pass.
                            GoTo WaitNextPage1

                        End If
                    End If

                    If x = 0 Then
                        DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。", vbOKOnly, "")

                        DebugPrint("ClassSbiE::LoginT R:005-8", "Log.txt")
                        mess = "システムエラー(ログイン)"
                        ReturnCd = -1
                        GoTo Exit_Function
                    End If
                    ' Set again here because it is the success value on the password path after
                    ' the "logout" marker was found.
                    ReturnCd = 1
                End If
            Else
                'ここにきた時はユーザーネームが記載されていないため、パスキー認証
                If InStr(html, "logout", CompareMethod.Text) = 0 Then
                    ' No username field and no "logout" in the body means neither a form nor a
                    ' signed-in page is shown.
                    mess = "失敗(メンテナンス中の可能性あり)"
                    ReturnCd = -1
                    GoTo Exit_Function
                End If
            End If
' Reached from the password path with "logout" found, from the passkey success jump, or from the
' signed-in branch above. Only one notice page is dismissed before the final rejection check.
WaitNextPage:
            If InStr(html, "重要なお知らせ", CompareMethod.Text) <> 0 Then
                Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#skipMsg > button').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            End If

            ' The check runs after the notice is dismissed, because the body read just before may
            ' show the rejection text for the page that follows.
            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                DebugPrint("ClassSbiE::LoginT R:XXX-7", "Log.txt")
                view2.Stop()
                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                Close()
                GoTo RetryLogin
            End If
        Catch ex As Exception
            ' Any other exception ends the attempt with ReturnCd 8 and puts the exception text in
            ' mess. It is not retried.
            DebugPrint("ClassSbiE::LoginT R:008", "Log.txt")

            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
        End Try

Exit_Function:
        ' Only a value of 1 records the account. Results of -1, 8, or 9 mapped to -1 leave the
        ' record unchanged.
        If ReturnCd = 1 Then
            RememberCurrentSbiProcessAccount()
        End If


        DebugPrint("ClassSbiE::LoginT R:009", "Log.txt")

        ' Every exit, successful or not, passes through Exit_Function, so FinishSWL is set to 1
        ' whatever ReturnCd holds.
        FinishSWL = 1
    End Function

End Class
