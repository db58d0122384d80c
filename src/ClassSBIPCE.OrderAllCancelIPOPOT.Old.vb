' Cancels every pending IPO/PO book-building application by scripting a WebView2 page. It first
' reuses the open session or logs in, then opens the IPO・PO application list. It then repeats a
' cycle: find a 取消 link, submit the cancel form with the trading PIN, and return to the list. The
' shared state is ReturnCd, errmess, mess, result and FinishSW.
Imports Microsoft.Web.WebView2.Core
Imports System.Threading

Partial Public Class ClassSBIPCE
    Inherits ClassBase
    Implements IClassSbiE

#Region "Method"

    Async Function OrderAllCancelIPOPOT(a区分 As String) As Task Implements IClassSbiE.OrderAllCancelIPOPOT
        Dim url As String
        Dim str1 As String
        Dim rc As Integer
        Try
            DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000", "Log.txt")

            ' InitializeAsync runs only when AssignForm returns True; otherwise the existing view2
            ' is reused as it is.
            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync()
            End If
            ' rc = 1 means the open session can be reused; rc = 0 sends control to LoginT. A
            ' hidden form keeps rc at 0, so it always logs in.
            rc = 0

            If Form.Visible = True Then
                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-01", "Log.txt")
                str1 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                url = view2.CoreWebView2.Source
                ' All three must hold for reuse: the body lacks the login prompt, the URL contains
                ' the site domain, and the last login was for this account.
                If InStr(str1, "お客様サイトへログイン", CompareMethod.Text) = 0 And InStr(url, "sbisec.co.jp", CompareMethod.Text) > 0 And Not IsLastSbiProcessLoginAccountDifferent() Then
                    rc = 1
                End If
            End If
            If rc = 1 Then
                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-02", "Log.txt")
                Dim str2 As String
                str2 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")
                ' If any of the three home-page markers is missing, the home tab is clicked and
                ' the body text is read again before the domestic-stock check.
                If Not (InStr(str2, "ログイン履歴", CompareMethod.Text) <> 0 And InStr(str2, "保有資産評価", CompareMethod.Text) <> 0 And InStr(str2, "重要なお知らせ", CompareMethod.Text) <> 0) Then
                    Await view2.ExecuteScriptAsync("document.querySelector('#home-global-nav')?.click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                    str2 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")

                End If
                If InStr(str2, "国内株式", CompareMethod.Text) <> 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav')?.click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                End If
                ' Re-reading innerText here decides the final rc: no 国内株式 text means the session
                ' is treated as unusable and forces a login below.
                str2 = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(str2, "国内株式", CompareMethod.Text) = 0 Then
                    rc = 0
                Else
                    rc = 1
                End If
            End If

            If rc = 0 Then
                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-03", "Log.txt")
                Await LoginT()
                ' Only login failures set mess and result = -2. Later failures report through
                ' errmess alone.
                If ReturnCd = 8 Then
                    mess = errmess
                    result = -2
                    Exit Try
                ElseIf ReturnCd = 9 Then
                    mess = "失敗(IE TimeOut)"
                    result = -2
                    Exit Try
                End If
                Await Sleep(m_option_sleep)
                Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav')?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If

            DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT R:003", "Log.txt")
            errmess = ""
            Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelectorAll('a.slc-nav-link').forEach(a=>{if(a.textContent.trim()==='IPO・PO')a.click();});")

            Await EdgeComplete(確認文, 0, 0)

            ' ReturnCd is read after each EdgeComplete call. Per the messages here, 8 means
            ' timeout and 9 means not found. Either one abandons the run.
            If ReturnCd = 8 Then
                DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT 新規上場株式ブックビルディング timeout", "Log.txt")
                errmess = "失敗(新規上場株式ブックビルディング timeout)"
                Exit Try
            ElseIf ReturnCd = 9 Then
                DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT 新規上場株式ブックビルディング 見つからず", "Log.txt")
                errmess = "失敗(新規上場株式ブックビルディング 見つからず)"
                Exit Try
            End If
            Await Sleep(m_option_sleep)
            Await QueryClick("document.querySelector('#main > div:nth-child(13) > div > a')", 20000)
            Await EdgeComplete("", 0, 0)

            If ReturnCd = 8 Then
                errmess = "失敗(新規上場株式ブックビルディング / 購入意思表示 timeout)"
                Exit Try
            ElseIf ReturnCd = 9 Then
                errmess = "失敗(新規上場株式ブックビルディング / 購入意思表示 見つからず)"
                Exit Try
            End If
            Await Sleep(m_option_sleep)

Top:
            DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT R:003", "Log.txt")

            ' The js builder is cleared so each pass builds the scan script fresh instead of
            ' appending to the previous pass's text.
            js.Length = 0
            js.AppendLine("ino=0;")
            js.AppendLine("for (let i = 0; i < document.links.length; i++)")
            js.AppendLine("{")
            js.AppendLine("  str=document.links[i].innerText;")
            js.AppendLine("  if(str=='取消') {")
            js.AppendLine("    ino=i;")
            js.AppendLine("    break;")
            js.AppendLine("  }")
            js.AppendLine("}")
            js.AppendLine("ino;")
            Dim linkIndex As Integer
            ' The script returns the index of the first link whose text is exactly 取消. The result
            ' comes back as text and is converted to Integer. For example, "7" gives 7. A result
            ' of 0 ends the loop as "nothing left to cancel".
            linkIndex = Await view2.ExecuteScriptAsync(js.ToString)
            If linkIndex = 0 Then
                Exit Try
            End If

            ' The synthetic click event is dispatched with bubbles false and cancelable true.
            Await view2.ExecuteScriptAsync("e=document.links[" & linkIndex & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete("", 0, 0)
            If ReturnCd = 8 Then
                errmess = "失敗(cancel timeout)"
                Exit Try
            ElseIf ReturnCd = 9 Then
                errmess = "失敗(cancel 見つからず)"
                Exit Try
            End If
            Await Sleep(m_option_sleep)
            ' SerializeObject turns m_pin into a quoted, escaped JavaScript string literal, so the
            ' PIN is assigned as a value and not spliced in as code.
            Await view2.ExecuteScriptAsync("e=document.getElementsByName('tr_pass')[0];e.value=" & Newtonsoft.Json.JsonConvert.SerializeObject(m_pin) & ";")
            Await Input_click_byName("cancel_btn")
            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)
            str1 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' Success leaves errmess empty so the loop continues. A wrong-password message or any
            ' other page sets errmess, which stops the loop below.
            If (InStr(str1, "ブックビルディングの申込取消を受付いたしました", CompareMethod.Text) > 0) Then
                errmess = ""
            ElseIf InStr(str1, "取引パスワードが間違っています", CompareMethod.Text) > 0 Then
                errmess = "失敗(取引パスワード不正)"

            Else
                errmess = "システムエラー(ログイン)"
            End If
            ' The code returns to the list page so that the next scan sees the list without the
            ' application just cancelled.
            Await DispatchByText("a", "新規上場株式ブックビルディング/購入意思表示画面へ戻る", 1)
            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)
            DebugPrint("ClassSBIPCE::OrderAllCancelIPOPOT R:004", "Log.txt")
            ' Rescans the list after each cancellation. The loop ends when no 取消 link remains,
            ' a cancellation fails, ReturnCd is 8 or 9, or an exception is thrown.
            If errmess <> "" Then Exit Try
            GoTo Top
        Catch ex As Exception
            DebugPrint("ClassSBI::OrderAllCancelT R:005", "Log.txt")
            ' Any exception is reported as ReturnCd 8 with the exception message in errmess.
            ReturnCd = 8
            errmess = "システムエラー(" + ex.Message + ")"
        End Try

        DebugPrint("ClassSBI::OrderAllCancelT R:006", "Log.txt")
        ' Every Exit Try lands here, so FinishSW is set to 1 on success, on failure and after an
        ' exception alike.
        FinishSW = 1
    End Function
#End Region
End Class
