' Logs in to a brokerage web site inside a WebView2 browser control and reports the outcome
' through shared fields rather than a return value. LoginT first checks whether the page already
' shows a logout button; if not, it opens the login page, waits for the ID field, types the ID and
' password, and clicks the login button. It then waits out any manual multi-factor step and
' classifies the resulting page by the text it contains, or takes a passkey path instead. Failures
' set ReturnCd to -1 or 8 and fill mess or errmess, and every path through label 9 then records
' the order-list link.
Option Compare Text

Imports Newtonsoft.Json

Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE


    ''' <summary>
    ''' Results are left in ReturnCd (1 when logged in), mess and errmess, and the URL fields, so
    ''' callers must read those after awaiting this task.
    ''' </summary>
    Public Async Function LoginT() As Task

        '********************************
        'ログイン処理（EDGE版）2022/12/23
        '********************************

        If AssignForm("マネックス", m_userid, m_pass, m_meigi, Me) = False Then GoTo 2
        ' Runs only when AssignForm succeeds; on False the code jumps straight to label 2 without
        ' initializing.
        Await InitializeAsync()

        '初期HTML検索
2:      DebugPrint("ClassMonexE::LoginT R:000", "Log.txt")

        ' Preset to 1 so that the already-logged-in shortcut below exits with success without
        ' touching ReturnCd again.
        ReturnCd = 1
        If [Form].Visible = True Then
            ' ExecuteScriptAsync returns the body HTML as a JSON-encoded string, so the marker
            ' checks here and below are plain substring searches on escaped text.
            Dim fromJSON = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(view2.CoreWebView2.Source, "monex.co.jp") <> 0 And CompareHTML(fromJSON, "btn_logout") Then
                ReturnCd = 1
                GoTo 9
            End If
        End If

        '未ログインならログインページ表示
5:      DebugPrint("ClassMonexE::LoginT R:001", "Log.txt")
        Dim start_url = "https://mst.monex.co.jp/pc/ITS/login/LoginIDPassword.jsp"

        Try
6:          DebugPrint("ClassMonexE::LoginT R:002", "Log.txt")
            ' CoreWebView2 is unusable until initialization completes, so this must finish before
            ' Navigate.
            Await view2.EnsureCoreWebView2Async
            view2.CoreWebView2.Navigate(start_url)

            ' EdgeComplete reports through ReturnCd; 8 and 9 are handled as failures, and any
            ' other value falls through.
            Await EdgeComplete("", 0, 0)

            If ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"
                GoTo 9
            ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                mess = "失敗(Loginタイムアウト)"
                ' Timeout code 9 is turned into -1 so callers see an ordinary failure.
                ReturnCd = -1
                GoTo 9
            End If
            Await Sleep(m_option_sleep)

            ' This one stopwatch bounds the ID-field polling, the post-login classification and
            ' the passkey wait together, counted from after the first page load.
            Dim s As New Stopwatch
            s.Restart()

            Dim enteredId As Object = Nothing
            Dim x As Object
Again2:
            ' Polls without any sleep until the ID field appears, a logout button shows an active
            ' session, or m_option_timeout milliseconds pass.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            x = InStr(html, "loginid", CompareMethod.Text)
            If x <> 0 Then
                DebugPrint("ClassMonexE::LoginT R:002-1", "Log.txt")
            Else

                If InStr(html, "btn_logout") <> 0 Then
                    DebugPrint("ClassMonexE::LoginT R:002-2", "Log.txt")
                    ReturnCd = 1
                    GoTo 9
                End If

                If m_option_timeout < s.ElapsedMilliseconds Then
                    DebugPrint("ClassMonexE::LoginT R:002-3", "Log.txt")
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1
                    GoTo 9
                End If
                GoTo Again2
            End If

            'ログインID・パスワード入力
7:          If CompareHTML(html, "loginid") Then

                DebugPrint("ClassMonexE::LoginT R:003", "Log.txt")
                Dim usePasskey As Boolean = False
                ' Under Option Compare Text this match ignores case, so "passkey" in both fields
                ' skips typing and goes straight to the passkey branch.
                If m_userid = "PASSKEY" And m_pass = "PASSKEY" Then
                    usePasskey = True
                    GoTo D
                End If


                'id入力
                Dim i As Integer
                ' Up to 11 attempts (0 to 10); JsonConvert turns each value into a valid
                ' JavaScript string literal, so quotes or backslashes in it cannot break the
                ' script.
                For i = 0 To 10
                    Await view2.ExecuteScriptAsync("document.getElementsByName('loginid')[0].value=" & JsonConvert.SerializeObject(m_userid) & ";")

                    'パスワード入力
                    Await Sleep(m_option_sleep)
                    Await view2.ExecuteScriptAsync("document.getElementsByName('passwd')[0].value=" & JsonConvert.SerializeObject(m_pass) & ";")

                    Await Sleep(m_option_sleep)

                    'id入力チェック
                    enteredId = Await view2.ExecuteScriptAsync("document.getElementsByName('loginid')[0].value;")
                    ' The read-back arrives JSON-quoted, for example "abc" with its quote marks,
                    ' so stripping Chr(34) leaves abc for the comparison.
                    enteredId = Replace(enteredId, Chr(34), "") '2022/12/15

                    'パスワード入力チェック
                    Dim enteredPass As Object = Await view2.ExecuteScriptAsync("document.getElementsByName('passwd')[0].value;")
                    enteredPass = Replace(enteredPass, Chr(34), "") '2022/12/15

                    ' If no attempt ever matches, the loop simply ends after the eleventh try and
                    ' the login click still goes ahead.
                    If m_userid = enteredId And enteredPass = m_pass Then
                        Exit For
                    End If
                Next

                ' The script retries every 500 ms until a button whose text is exactly ログイン
                ' exists, then clicks it once; ExecuteScriptAsync returns without waiting for that
                ' click.
                Dim clickLogin As String = "(()=>{let t=setInterval(()=>{let b=[...document.querySelectorAll('button')].find(x=>x.textContent.trim()==='ログイン');if(b){b.click();clearInterval(t);}},500);})();"
                Await view2.ExecuteScriptAsync(clickLogin)

                Await EdgeComplete("", 0, 0)
                If ReturnCd = 8 Then
                    Me.errmess = "失敗(ログイン timeout)"
                    GoTo 9
                ElseIf ReturnCd = 9 Then
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1
                    GoTo 9
                End If

                Await Sleep(m_option_sleep)
8:              html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                ' A manual multi-factor prompt: the loop below has no timeout and waits until the
                ' prompt text disappears from the page.
                If InStr(html, "[認証する]をクリックしてください", CompareMethod.Text) <> 0 Then

                    DebugPrint("ClassMonexE::LoginT R:003-3-1", "Log.txt")
                    DebugMsgBox("恐れ入りますが、多要素処理を手作業でお願い致します。", MsgBoxStyle.OkOnly, "")

13:                 Do
                        Try
                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            If InStr(html, "[認証する]をクリックしてください", CompareMethod.Text) <> 0 Then
                                Await Sleep(m_option_sleep)
                            Else
                                Await Sleep(m_option_sleep)
                                FinishEdgeEnvResult = 1
                                Exit Do
                            End If
                        Catch ex As Exception
                            ' Any script error while waiting restarts the whole login from label
                            ' 2.
                            GoTo 2
                        End Try
                    Loop

                End If

                ' Order matters: a logout button wins first, then the shared timeout, then
                ' specific error texts; an unrecognized page loops back to label 8 and is re-read
                ' without a sleep.
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                x = InStr(html, "btn_logout", CompareMethod.Text)
                If x <> 0 Then
                    DebugPrint("ClassMonexE::LoginT R:003-3", "Log.txt")
                    GoTo D
                ElseIf m_option_timeout < s.ElapsedMilliseconds Then
                    DebugPrint("ClassMonexE::LoginT R:003-4", "Log.txt")
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1
                    GoTo 9
                ElseIf InStr(html, "ログインID または パスワードがご登録と異なります", CompareMethod.Text) > 0 Then
                    DebugMsgBox("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Login認証エラー)"
                    ReturnCd = -1
                    GoTo 9
                ElseIf InStr(html, "パスキーでのみログインが設定されています", CompareMethod.Text) > 0 Then
                    usePasskey = True
                    DebugPrint("ClassMonexE::LoginT パスキーでのみログインが設定されています", "Log.txt")
                    GoTo D
                ElseIf InStr(html, "未読の事前交付書面", CompareMethod.Text) > 0 Then
                    DebugMsgBox("未読の事前交付書面があります。書面を読んでから再実行して下さい。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    errmess = "失敗(未読の事前交付書面あり)"
                    ReturnCd = -1
                    GoTo 9
                ElseIf InStr(html, "errorbox", CompareMethod.Text) > 0 Then
                    DebugPrint("ClassMonexE::LoginT R:003-5", "Log.txt")
                    ' The error text comes back JSON-encoded, so it is deserialized to a plain
                    ' string before being put into errmess.
                    Dim fromJSON = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#errorbox .errormessage').textContent.trim();")
                    Dim message As String
                    message = JsonConvert.DeserializeObject(Of String)(fromJSON)

                    Me.errmess = "失敗(" & message & ")"
                    ReturnCd = -1
                    GoTo 9
                Else
                    GoTo 8
                End If

' Reached either from the PASSKEY credentials or from the passkey-only message; it clicks the
' element with id passkeys and waits for loading twice, with a sleep in between.
D:              If usePasskey = True Then
                    Await view2.ExecuteScriptAsync("document.getElementById(""passkeys"").click();")
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                    Await EdgeComplete("", 0, 0)

                    Await Sleep(m_option_sleep)

16:                 html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    x = InStr(html, "btn_logout", CompareMethod.Text)
                    If x <> 0 Then
                        DebugPrint("ClassMonexE::LoginT R:003-3", "Log.txt")
                        GoTo E
                    ElseIf m_option_timeout < s.ElapsedMilliseconds Then
                        DebugPrint("ClassMonexE::LoginT R:003-4", "Log.txt")
                        GoTo E
                    ElseIf InStr(html, "未読の事前交付書面", CompareMethod.Text) > 0 Then
                        DebugMsgBox("未読の事前交付書面があります。書面を読んでから再実行して下さい。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        Me.errmess = "失敗(未読の事前交付書面あり)"
                        ReturnCd = -1
                        GoTo 9
                    ElseIf InStr(html, "errorbox", CompareMethod.Text) > 0 Then
                        DebugPrint("ClassMonexE::LoginT R:003-5", "Log.txt")
                        Dim fromJSON = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#errorbox .errormessage').textContent.trim();")
                        Dim message As String
                        message = JsonConvert.DeserializeObject(Of String)(fromJSON)
                        Me.errmess = "失敗(" & message & ")"
                        ReturnCd = -1
                        GoTo 9
                    Else
                        GoTo 16
                    End If
                End If

' Final check shared by the password and passkey paths: success requires the logout button.
E:              html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If CompareHTML(html, "btn_logout") = False Then
                    DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                    mess = "システムエラー(ログイン)"
                    ReturnCd = -1
                    GoTo 9
                Else
                    ReturnCd = 1
                End If
            Else
                ' Reached when CompareHTML rejects the page even though InStr found loginid;
                ' without a logout button this is reported as possible maintenance, otherwise
                ' ReturnCd keeps its earlier value.
                If InStr(html, "btn_logout", CompareMethod.Text) = 0 Then
                    mess = "失敗(メンテナンス中の可能性あり)"
                    ReturnCd = -1
                End If
            End If
        Catch ex As Exception
            DebugPrint("ClassMonexE::LoginT R:004 " & ex.Message, "Log.txt")
            ' Code 8 marks an exception, as distinct from -1 for failures that were recognized on
            ' the page.
            ReturnCd = 8
            DebugMsgBox("ログイン処理でシステムエラーが発生しました。接続リセットをお試しください。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            mess = "システムエラー(" & ex.Message & ")"
        End Try

        '取引報告書
9:      DebugPrint("ClassMonexE::LoginT R:005 " & errmess, "Log.txt")

        ' Runs on both success and failure exits: GetHrefByText leaves the link for 注文約定一覧 in
        ' PUrl, which becomes both the cash and margin URL before FinishSWL is set.
        Await GetHrefByText("a", "注文約定一覧", 1)
        m_Genbutsu_Url = PUrl
        m_Shinyou_Url = PUrl

3:      FinishSWL = 1

    End Function


End Class
