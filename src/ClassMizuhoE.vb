' Logs in to a securities web site by driving a WebView2 browser, using the form, credentials and
' name that AssignForm supplies. LoginT first checks whether the page already shows the logged-in
' marker. If not, it opens the login page and fills the user and password fields by injected
' script, or starts the passkey prompt. It then polls the page body for extra authentication
' screens, which a person must complete by hand. The outcome is left in ReturnCd and mess, and
' Option Compare Text makes every InStr test below case-insensitive.
Option Compare Text
Option Explicit On

Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.CallType
Imports Newtonsoft.Json.Linq
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.Win32
Imports System.Resources


Partial Public Class ClassMizuhoE
    Inherits ClassBase
    Implements IClassMizuhoE

    'マルチスレッドではなく、マルチタスクにすることにより、スレッドの重複による
    'UIスレッドのロックを回避出来るはずだが、EdgeDriverはマルチスレッドに対応している
    'WebView2に対応したEdgeDriverは中途半端（対応しているが対応していない）である。
    'いづれ対応するだろうが。その時になったら、マルチスレッドで問題なく動くようになる
    'はずである。それまではマルチタスクで様子を見るしかない。
    'WebView2に対応すれば、指定したブラウザーをシームレスに操作出来るはずです。
    Async Function LoginT() As Task 'ログイン
        ' When AssignForm returns False, browser initialisation is skipped and control goes
        ' straight to the logged-in check.
        If AssignForm("みずほ", m_userid, m_pass, m_meigi, Me) = False Then GoTo Pos_001
        Await InitializeAsync() 'ブラウザーの初期化
' The verification loops also jump here on a script error, so login restarts from the logged-in
' check, with ReturnCd back to 1 and retryCount back to 0.
Pos_001:
        Me.DebugPrint($"ClassMizuhoE::LoginT R:000", "Log.txt")
        ReturnCd = 1
        ' The shortcut applies only while the form is visible. The page counts as already logged
        ' in when the browser source URL contains the site domain and the body contains
        ' rmfCmnCauSysLgoAction.do; then nothing is navigated and ReturnCd stays 1.
        If Form.Visible Then
            Dim bodyHtml = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If Not InStr(view2.CoreWebView2.Source, "mizuho-sc.com") = 0 And CompareHTML(bodyHtml, "rmfCmnCauSysLgoAction.do") Then
                ReturnCd = 1
                GoTo Pos_999
            End If
        End If
        Me.DebugPrint($"ClassMizuhoE::LoginT R:001", "Log.txt")
        Dim url As String = "https://mnc.mizuho-sc.com/web/rmfIndexWebAction.do"
Pos_002:
        Try
            Me.DebugPrint($"ClassMizuhoE::LoginT R:002", "Log.txt")
            view2.CoreWebView2.Navigate(url) 'Webサイトの参照
            ' The code reads ReturnCd right after EdgeComplete. A value of 8 is reported as a
            ' system error (the site is likely down) and 9 as a timeout, and both end the login at
            ' once.
            Await Sleep(m_option_sleep)
            Await EdgeComplete("", 0, 0) '完了を待つ
            '第一段階の失敗は多くの場合システムエラー（サイトが落ちている）を示している可能性があるため
            If ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"
                GoTo Pos_999
            End If
            If ReturnCd = 9 Then
                mess = "Timeout(Login画面表示)"
                GoTo Pos_999
            End If
            Me.DebugPrint($"ClassMizuhoE::LoginT R:003", "Log.txt")
            Dim bodyHtml = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' Finding the passwd2 element means the login form is showing. Otherwise the else
            ' branch below decides from this same bodyHtml.
            If CompareHTML(bodyHtml, "passwd2") Then
                Dim retryCount As Integer = 0
                ' When both the user id and the password equal PASSKEY, passkey login is chosen.
                ' The code clicks fidoAuthDisplay, then polls with no limit until either of the
                ' two post-login texts appears. Control then jumps to Label0002, which skips the
                ' mail and additional-authentication checks.
                If m_userid = "PASSKEY" And m_pass = "PASSKEY" Then
                    Me.DebugPrint($"ClassMizuhoE::LoginT パスキー認証", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementById(""fidoAuthDisplay"").click();")
                    Await Sleep(m_option_sleep)
                    'パスキーエリアで認証してください。のプロンプトが表示されます。人の手で解決してもらう
                    Try
                        Do
                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            If InStr(html, "口座残高状況") = 0 And InStr(html, "お客様へのご連絡") = 0 Then 'パスキー認証中なら、まだここにいる
                                Await Sleep(m_option_sleep)
                            Else
                                Await Sleep(m_option_sleep)
                                Exit Do
                            End If
                        Loop
                    Catch ex As Exception
                        Me.DebugPrint($"ClassMizuhoE::LoginT パスキー認証 例外発生", "Log.txt")
                        GoTo Pos_001
                    End Try
                    Me.DebugPrint($"ClassMizuhoE::LoginT パスキー認証 完了", "Log.txt")
                    GoTo Label0002
                Else
                    ' JsonConvert.ToString with a single-quote delimiter turns the credential into
                    ' a quoted, escaped JavaScript string literal. This keeps quotes or
                    ' backslashes in the value from breaking the injected statement.
                    Await view2.ExecuteScriptAsync("document.querySelector('#passwd2').value=" & Newtonsoft.Json.JsonConvert.ToString(m_userid, "'"c) & ";")
                End If
                Await view2.ExecuteScriptAsync("document.querySelector('#passwd1').value=" & Newtonsoft.Json.JsonConvert.ToString(m_pass, "'"c) & ";")
                ' The button is clicked by dispatching a synthetic click event, created
                ' non-bubbling and cancelable, instead of calling click().
                Await view2.ExecuteScriptAsync("e=document.querySelector('button[value=""buttonLogin""]');" &
                                               "var evt = document.createEvent('MouseEvents');" &
                                               "evt.initEvent('click', false, true);" &
                                               "e.dispatchEvent(evt);")
                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)
                retryCount = 0
' Label0001 is the re-check point for the page after login. Each failed check adds 1 to retryCount
' before jumping back. With retryCount 0 to 9 it retries, and at 10 it gives up, so the page is
' examined 11 times in all.
Label0001:
                Me.DebugPrint($"ClassMizuhoE::LoginT R:004", "Log.txt")
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' On the mail-authentication intro page, the proceed button sends the code.
                ' Optional chaining makes the click a no-op if the button is absent. The
                ' code-entry page is then handled by the check at 124.
                If InStr(html, "メール認証") <> 0 And InStr(html, "追加認証についての詳細は") <> 0 And InStr(html, "送信") <> 0 Then
                    Me.DebugPrint($"ClassMizuhoE::LoginT R:004-1", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.querySelector('button.btn-proceed.apl-js-buttondisable')?.click();")
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                End If
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' Each manual step below uses the same loop. It polls the body every
                ' m_option_sleep until the step's marker texts disappear, then sets
                ' FinishEdgeEnvResult to 1. There is no timeout. A script exception restarts the
                ' login from Pos_001.
                If InStr(html, "ログイン追加認証") <> 0 And InStr(html, "認証コード") <> 0 Then
                    Me.DebugPrint($"ClassMizuhoE::LoginT R:005", "Log.txt")
                    DebugMsgBox($"恐れ入りますが、ログイン追加認証を手作業でお願い致します。", MsgBoxStyle.OkOnly, "")
                    Do
                        Try
                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            If InStr(html, "ログイン追加認証") <> 0 And InStr(html, "認証コード") <> 0 Then
                                Await Sleep(m_option_sleep) 'ログイン追加認証中なら、まだここにいる
                            Else
                                Await Sleep(m_option_sleep) 'ログイン追加認証を入力完了したら、ここに来るので、少し待ってから、先に進む
                                FinishEdgeEnvResult = 1
                                Exit Do
                            End If
                        Catch ex As Exception
                            GoTo Pos_001
                        End Try
                    Loop
                End If
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(html, "メール認証") <> 0 And InStr(html, "認証コード入力") <> 0 Then
                    Me.DebugPrint($"ClassMizuhoE::LoginT R:005-2", "Log.txt")
                    DebugMsgBox($"恐れ入りますが、ログイン追加認証を手作業でお願い致します。", MsgBoxStyle.OkOnly, "")
                    Do
                        Try
                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            If InStr(html, "メール認証") <> 0 And InStr(html, "認証コード入力") <> 0 Then
                                Await Sleep(m_option_sleep) 'ログイン追加認証中なら、まだここにいる
                            Else
                                Await Sleep(m_option_sleep) 'ログイン追加認証を入力完了したら、ここに来るので、少し待ってから、先に進む
                                FinishEdgeEnvResult = 1
                                Exit Do
                            End If
                        Catch ex As Exception
                            GoTo Pos_001
                        End Try
                    Loop
                End If
Label0002:
                ' Both the password path and the passkey path reach this one-time-password check.
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(html, "ワンタイムパスワード認証") <> 0 And InStr(html, "認証アプリ") <> 0 And InStr(html, "表示されているコード") <> 0 Then
                    Me.DebugPrint($"ClassMizuhoE::LoginT R:006", "Log.txt")
                    DebugMsgBox($"恐れ入りますが、ワンタイムパスワード認証を手作業でお願い致します。", MsgBoxStyle.OkOnly, "")
                    Do
                        Try
                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            If InStr(html, "ワンタイムパスワード認証") <> 0 And InStr(html, "認証アプリ") <> 0 And InStr(html, "表示されているコード") <> 0 Then
                                Await Sleep(m_option_sleep) 'ワンタイムパスワード認証中なら、まだここにいる
                            Else
                                Await Sleep(m_option_sleep) 'ワンタイムパスワード認証を入力完了したら、ここに来るので、少し待ってから、先に進む
                                FinishEdgeEnvResult = 1
                                Exit Do
                            End If
                        Catch ex As Exception
                            GoTo Pos_001
                        End Try
                    Loop
                End If
                ' After a manual loop ends, html holds the body read on the poll where the marker
                ' texts had gone. The notices below are matched against that body.
                Me.DebugPrint($"ClassMizuhoE::LoginT R:007", "Log.txt")
                ' Each of these three notices records a failure in mess and sets ReturnCd to -1
                ' without jumping, so control still reaches the marker check below.
                If InStr(html, "初期パスワード変更") <> 0 Then
                    DebugMsgBox($"初期パスワード変更手続きを行ってから、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Login初期変更エラー)"
                    ReturnCd = -1
                End If
                If InStr(html, "Eメールアドレス登録") <> 0 Then
                    DebugMsgBox($"Eメールアドレス登録手続きを行ってから、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Login初期エラー)"
                    ReturnCd = -1
                End If
                If InStr(html, "電子交付による書面交付の確認") <> 0 Then
                    DebugMsgBox($"電子交付による書面交付の確認手続きを行ってから、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Login書面交付の確認手続きエラー)"
                    ReturnCd = -1
                End If
                ' Without the marker, a wrong-credentials message ends the login with -1. Any
                ' other page is retried through Label0001 after a further wait.
                If InStr(html, "rmfCmnCauSysLgoAction.do") = 0 Then '現在の位置がログイン画面のままなら、reLogin
                    Me.DebugPrint($"ClassMizuhoE::LoginT R:008", "Log.txt")
                    If InStr(html, "ユーザーネーム又はパスワードが正しくありません") > 0 Then
                        Me.DebugPrint($"ClassMizuhoE::LoginT R:009", "Log.txt")
                        DebugMsgBox($"ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                        mess = "失敗(Login認証エラー)"
                        ReturnCd = -1
                    Else
                        Me.DebugPrint($"ClassMizuhoE::LoginT R:010", "Log.txt")
                        If 10 <= retryCount Then
                            DebugMsgBox($"何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                            mess = "システムエラー(ログイン)"
                            ReturnCd = -1
                        Else
                            retryCount += 1
                            Await EdgeComplete("", 0, 0)
                            Await Sleep(m_option_sleep)
                            GoTo Label0001
                        End If
                    End If
                Else
                    Me.DebugPrint($"ClassMizuhoE::LoginT R:011", "Log.txt")
                    ReturnCd = 1
                End If
            Else
                ' With no login form and no marker, the site is treated as possibly under
                ' maintenance. If the marker is present, ReturnCd keeps the value it had after
                ' EdgeComplete.
                If InStr(bodyHtml, "rmfCmnCauSysLgoAction.do") = 0 Then '現在の位置がログイン画面のままなら、reLogin
                    Me.DebugPrint($"ClassMizuhoE::LoginT R:012", "Log.txt")
                    mess = "失敗(メンテナンス中の可能性あり)"
                    ReturnCd = -1
                End If
            End If
        Catch e As System.Exception
            Me.DebugPrint($"ClassMizuhoE::LoginT R:013", "Log.txt")
            ReturnCd = 8
            mess = "システムエラー(" & e.Message & ")"
            Me.DebugPrint(mess)
        End Try
Pos_999:
        Me.DebugPrint($"ClassMizuhoE::LoginT R:014", "Log.txt")
        ' Every path that leaves the Try normally, or through Pos_999, sets FinishSWL to 1 here
        ' after ReturnCd and mess have been settled.
        FinishSWL = 1
    End Function

End Class
