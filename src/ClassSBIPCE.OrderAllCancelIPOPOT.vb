' Cancels every IPO/PO book-building application on the broker's site by driving a WebView2
' browser through login, the IPO list and each cancel form. The session is reused when the page
' already shows a logged-in domestic-stock view; otherwise LoginT runs. Cancel links are collected
' once from the list page, then each is opened, the trading password is filled, the cancel button
' is pressed, and the method returns to the list to confirm that link is gone. Outcomes go to the
' shared fields errmess, ReturnCd, mess and result, and FinishSW is set to 1 on every exit path,
' including exceptions. Option Compare Text makes the = , <> and InStr checks below
' case-insensitive.
Option Compare Text

Imports Newtonsoft.Json

Partial Public Class ClassSBIPCE
    Inherits ClassBase
    Implements IClassSbiE

    Public Async Function OrderAllCancelIPOPOT(a区分 As String) As Task

        ' Set when any link's cancel button could not be clicked. That item is skipped rather than
        ' aborting the loop, and the flag only becomes a message at the end.
        Dim repeat As Boolean = False
        ' 1 means an existing logged-in session can be reused; 0 means LoginT must run.
        Dim connected As Integer

        Try
            DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000","Log.txt")
            ' When AssignForm returns False, InitializeAsync is skipped and the session check
            ' starts straight away.
            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) = False Then
                GoTo CheckSession
            End If

            Await InitializeAsync()

CheckSession:
            connected = 0

            If Form.Visible = True Then
                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-01","Log.txt")
                Dim html As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim url As String = view2.CoreWebView2.Source

                ' A session counts as live only when all three hold: no login prompt in the body,
                ' the URL is on the broker's domain, and the last login account matches.
                If InStr(html, "お客様サイトへログイン") = 0 And InStr(url, "sbisec.co.jp") > 0 And Not IsLastSbiProcessLoginAccountDifferent() Then
                    connected = 1
                End If
            End If

            If connected = 1 Then
                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-02","Log.txt")
                Dim html As String

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")
                ' If the top page's three markers are not all present, the home nav is clicked and
                ' the text is read again before the domestic-stock check.
                If Not (InStr(html, "ログイン履歴") <> 0 And InStr(html, "保有資産評価") <> 0 And InStr(html, "重要なお知らせ") <> 0) Then
                    Await view2.ExecuteScriptAsync("document.querySelector('#home-global-nav')?.click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")
                End If


                If InStr(html, "国内株式") <> 0 Then
                    '成功
                    Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav')?.click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                End If

                Dim html2 As String
                ' The check is repeated after navigation, so a session that turns out not to reach
                ' the domestic-stock page falls back to a full login.
                html2 = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(html2, "国内株式") = 0 Then
                    connected = 0
                Else
                    connected = 1
                End If
            End If

            If connected = 0 Then
                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-03","Log.txt")

                Await LoginT()
                ' Login failures set result to -2 and skip straight to function_return; code 8
                ' reuses LoginT's own error text.
                If ReturnCd = 8 Then
                    mess = errmess
                    result = -2
                    GoTo function_return
                End If
                If ReturnCd = 9 Then
                    mess = "失敗(IE TimeOut)"
                    result = -2
                    GoTo function_return
                End If

                Await Sleep(m_option_sleep)
                Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav')?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

            End If

            DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT R:003","Log.txt")
            ' Cleared here so the final repeat check and the caller see only errors from this
            ' cancel run.
            errmess = ""
            Await NavigateSbiIpoTradeT()
            Await EdgeComplete(確認文, 0, 0)
            If ReturnCd = 8 Then
                DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT 新規上場株式ブックビルディング timeout","Log.txt")
                errmess = "失敗(新規上場株式ブックビルディング timeout)"
                GoTo function_return
            End If
            If ReturnCd = 9 Then
                DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT 新規上場株式ブックビルディング 見つからず","Log.txt")
                errmess = "失敗(新規上場株式ブックビルディング 見つからず)"
                GoTo function_return
            End If

            Await Sleep(m_option_sleep)

            ' If the IPO list does not appear, the action is clicked by any of the '|'-separated
            ' captions and the wait is retried once.
            If Await WaitForSbiIpoListT() = False Then
                If Await ClickSbiIpoActionT("", "新規上場株式ブックビルディング|購入意思表示|申込内容") = False Then
                    errmess = "失敗(IPO申込一覧が見つかりません)"
                    GoTo function_return
                End If
                Await EdgeComplete("", 0, 0)
                If Await WaitForSbiIpoListT() = False Then
                    errmess = "失敗(IPO申込一覧の表示 timeout)"
                    GoTo function_return
                End If
            End If

            ' The script returns a de-duplicated array of absolute hrefs for cancel links, which
            ' ExecuteScriptAsync hands back as JSON. A JSON null result gives Nothing, and an
            ' empty array ends the run with no error message.
            Dim streamJSON As String = Await view2.CoreWebView2.ExecuteScriptAsync("Array.from(new Set(Array.from(document.querySelectorAll('a[href*=""/oeacw021""]')).map(a => a.href)));")
            Dim cancelLinks As List(Of String) = JsonConvert.DeserializeObject(Of List(Of String))(streamJSON)
            If cancelLinks Is Nothing Then
                errmess = "失敗(取消対象一覧を取得できません)"
                GoTo function_return
            End If
            If cancelLinks.Count = 0 Then
                DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT 取消対象なし（成功）","Log.txt")
                GoTo function_return
            End If

            Dim cancelCnt As Integer = 0
            For Each cancelLink In cancelLinks
                DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT R:003","Log.txt")
                ' Serializing the URL yields a quoted, escaped JavaScript string literal that can
                ' be spliced into the scripts below.
                Dim cancelLinkJSON As String = JsonConvert.SerializeObject(cancelLink)
                Dim cancelLinkFound As Boolean = False
                Dim cancelLinkWaitCount As Integer = 0
                Do
                    ' The link is clicked only once the document is fully loaded and an exact href
                    ' match exists. The result comes back as JSON true/false.
                    Dim foundJSON As String = Await view2.CoreWebView2.ExecuteScriptAsync("(() => { if (document.readyState !== 'complete') return false; const a = Array.from(document.links).find(a => a.href === " & cancelLinkJSON & "); if (!a) return false; a.click(); return true; })()")
                    cancelLinkFound = JsonConvert.DeserializeObject(Of Boolean)(foundJSON)
                    If cancelLinkFound Then Exit Do
                    Await Task.Delay(100)
                    cancelLinkWaitCount += 1
                Loop While cancelLinkWaitCount <= 49
                If cancelLinkFound = False Then
                    errmess = "失敗(未処理の取消対象リンクが見つかりません: " & cancelCnt & "/" & cancelLinks.Count & "件完了)"
                    DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT " & errmess,"Log.txt")
                    GoTo function_return
                End If

                Await EdgeComplete("", 0, 0)
                If ReturnCd = 8 Then
                    errmess = "失敗(cancel timeout)"
                    GoTo function_return
                End If
                If ReturnCd = 9 Then
                    errmess = "失敗(cancel 見つからず)"
                    GoTo function_return
                End If

                Await Sleep(m_option_sleep)

                Dim cancelPasswordJSON As String = JsonConvert.SerializeObject(m_pin)
                Dim cancelPasswordResultJSON As String
                Dim cancelPasswordResult As String = "PASSWORD_NOT_FOUND"
                Dim cancelPasswordWaitCount As Integer = 0
                Do
                    ' The password is typed only when the current path and p_cd query value match
                    ' the chosen cancel link, so a stale or different page reports
                    ' PASSWORD_NOT_FOUND. The input and change events are dispatched so page
                    ' scripts see the new value.
                    cancelPasswordResultJSON = Await view2.CoreWebView2.ExecuteScriptAsync("(() => { const target = new URL(" & cancelLinkJSON & "); if (location.pathname !== target.pathname || new URLSearchParams(location.search).get('p_cd') !== target.searchParams.get('p_cd')) return 'PASSWORD_NOT_FOUND'; const pass = document.querySelector('#inpPass, input[name=tr_pass]'); if (!pass) return 'PASSWORD_NOT_FOUND'; pass.value = " & cancelPasswordJSON & "; pass.dispatchEvent(new Event('input', { bubbles: true })); pass.dispatchEvent(new Event('change', { bubbles: true })); return 'OK'; })()")
                    cancelPasswordResult = JsonConvert.DeserializeObject(Of String)(cancelPasswordResultJSON)
                    If cancelPasswordResult = "OK" Then Exit Do
                    Await Task.Delay(100)
                    cancelPasswordWaitCount += 1
                Loop While cancelPasswordWaitCount <= 49

                ' cancelResult starts as WAIT when the password was filled; otherwise it keeps
                ' PASSWORD_NOT_FOUND, which fails the CLICKED check below.
                Dim cancelResult As String = If(cancelPasswordResult = "OK", "WAIT", cancelPasswordResult)
                Dim cancelFailed As Boolean = False
                If cancelPasswordResult = "OK" Then
                    Dim cancelWaitCount As Integer = 0
                    Do
                        Dim cancelResultJSON As String = Await view2.CoreWebView2.ExecuteScriptAsync("(() => { const b = document.querySelector('button[name=cancel_btn], input[name=cancel_btn]'); if (!b) return 'BUTTON_NOT_FOUND'; if (b.disabled) return 'DISABLED'; b.click(); return 'CLICKED'; })()")
                        cancelResult = JsonConvert.DeserializeObject(Of String)(cancelResultJSON)
                        ' Only DISABLED keeps polling. CLICKED or BUTTON_NOT_FOUND ends the loop
                        ' at once, and a button still disabled after 50 tries leaves DISABLED.
                        If cancelResult <> "DISABLED" Then Exit Do
                        Await Task.Delay(100)
                        cancelWaitCount += 1
                    Loop While cancelWaitCount <= 49
                End If
                If cancelResult <> "CLICKED" Then
                    DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT 取消ボタン未実行: " & cancelResult,"Log.txt")
                    repeat = True
                    cancelFailed = True
                    ' Jumps past the result check but still returns to the list, so the remaining
                    ' links are processed.
                    GoTo repeat_return
                End If

                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)

                Dim html1 As String = ""
                Dim finishedWaitCount As Integer = 0
                Do
                    html1 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    ' Waits for either the acceptance text or the wrong-password text. If neither
                    ' appears in time, the list check after returning decides the outcome.
                    If InStr(html1, "ブックビルディングの申込取消を受付いたしました") > 0 OrElse InStr(html1, "取引パスワードが間違っています") > 0 Then Exit Do
                    Await Task.Delay(100)
                    finishedWaitCount += 1
                Loop While finishedWaitCount <= 49

                If InStr(html1, "取引パスワードが間違っています") > 0 Then
                    errmess = "失敗(取引パスワード不正)"
                    ' The wrong-password case records an error and skips the list check, but the
                    ' loop still moves on to the next link.
                    cancelFailed = True
                ElseIf InStr(html1, "ブックビルディングの申込取消を受付いたしました") = 0 Then
                    DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT 完了文言未一致、申込一覧で取消結果を確認","Log.txt")
                End If

repeat_return:
                ' A link to the oeliw011 page (path followed by '?' or the end) is preferred.
                ' Otherwise the script falls back to a link whose whitespace-stripped caption is
                ' one of the two return captions.
                Dim backJSON As String = Await view2.CoreWebView2.ExecuteScriptAsync("(() => { const links = Array.from(document.links); const a = links.find(a => /\/oeliw011(?:\?|$)/.test(a.getAttribute('href') || '')) || links.find(a => ['前の画面に戻る', '新規上場株式ブックビルディング/購入意思表示画面へ戻る'].includes((a.innerText || '').replace(/\s/g, ''))); if (!a) return false; a.click(); return true; })()")
                If JsonConvert.DeserializeObject(Of Boolean)(backJSON) = False Then
                    errmess = "失敗(IPO申込一覧へ戻るリンクが見つかりません)"
                    GoTo function_return
                End If

                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)
                Dim ipoListReturned As Boolean = False
                Dim returnWaitCount As Integer = 0
                Do
                    ' The list is recognised by a fully loaded document whose h1, with whitespace
                    ' removed, reads exactly IPO・PO.
                    ipoListReturned = JsonConvert.DeserializeObject(Of Boolean)(Await view2.CoreWebView2.ExecuteScriptAsync("document.readyState === 'complete' && (document.querySelector('h1')?.innerText || '').replace(/\s/g, '') === 'IPO・PO';"))
                    If ipoListReturned Then Exit Do
                    Await Task.Delay(100)
                    returnWaitCount += 1
                Loop While returnWaitCount <= 49
                If ipoListReturned = False Then
                    errmess = "失敗(IPO申込一覧への復帰が完了しません: " & cancelCnt & "/" & cancelLinks.Count & "件完了)"
                    GoTo function_return
                End If

                ' Success is counted only when the list no longer contains this exact cancel href.
                ' Page-not-ready and wrong-heading states count as still present, so polling
                ' continues through them.
                If cancelResult = "CLICKED" AndAlso cancelFailed = False Then
                    Dim cancelRemains As Boolean = True
                    Dim cancelCheckCount As Integer = 0
                    Do
                        cancelRemains = JsonConvert.DeserializeObject(Of Boolean)(Await view2.CoreWebView2.ExecuteScriptAsync("document.readyState !== 'complete' || (document.querySelector('h1')?.innerText || '').replace(/\s/g, '') !== 'IPO・PO' || Array.from(document.links).some(a => a.href === " & cancelLinkJSON & ");"))
                        If cancelRemains = False Then Exit Do
                        Await Task.Delay(100)
                        cancelCheckCount += 1
                    Loop While cancelCheckCount <= 49
                    If cancelRemains = True Then
                        ' The count is not increased and the loop continues. Later items can
                        ' overwrite this message.
                        errmess = "失敗(取消対象が申込一覧に残っています)"
                    Else
                        cancelCnt += 1
                        DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT 取消完了: " & cancelCnt & "/" & cancelLinks.Count,"Log.txt")
                    End If
                End If

                DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT R:004","Log.txt")
            Next
            ' The skip message is used only when no more specific error was recorded, since
            ' errmess was cleared at the start.
            If repeat = True AndAlso errmess = "" Then
                errmess = "失敗(取消ボタンが有効化されず、対象をスキップしました)"
            End If
        Catch ex As Exception
            DebugPrint("ClassSBI::OrderAllCancelT R:005", "Log.txt")
            ' Any exception ends the run with ReturnCd 8 and the exception text in errmess.
            ReturnCd = 8
            DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT 例外: " & ex.Message,"Log.txt")
            errmess = "システムエラー(" & ex.Message & ")"
        End Try

function_return:
        DebugPrint("ClassSBI::OrderAllCancelT R:006", "Log.txt")

        ' Reached on every path, including early jumps and the catch block, and it signals that
        ' the operation has finished.
        FinishSW = 1

        Return
    End Function

End Class
