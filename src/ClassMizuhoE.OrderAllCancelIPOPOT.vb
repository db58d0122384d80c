' Cancels every IPO lottery application on the brokerage site by driving the WebView2 page. It
' first checks whether the visible browser already holds a logged-in session and calls LoginT when
' it does not. It then opens the application list and loops: it clicks a cancel link, enters the
' trading password, proceeds, checks the page for password errors and confirms. The loop stops
' once no cancel link is found. Results go to the caller through shared fields: ReturnCd, errmess,
' mess and result, with FinishSW set to 1 when the method ends.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Threading
Imports Newtonsoft.Json

Partial Public Class ClassMizuhoE
    Inherits ClassBase

    ''' <summary>
    '''  取消依頼を全解除する関数
    ''' </summary>
    Public Async Function OrderAllCancelIPOPOT(ByVal a区分 As String) As Task
        Try
            DebugPrint("ClassMizuhoE::OrderAllCancelT R:000", "Log.txt")

            If AssignForm("みずほ", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync()
            End If

            ' r = 1 means the current page looks like a live session, and 0 means a login is
            ' needed.
            Dim r As Integer = 0
            ' A hidden form skips this check, so it always goes through LoginT.
            If Form.Visible Then
                Dim title As String = view2.CoreWebView2.DocumentTitle
                Dim url As String = view2.CoreWebView2.Source
                If title <> "ログイン｜みずほ証券ネット倶楽部" And InStr(url, "https://mnc.mizuho-sc.com/web", CompareMethod.Text) > 0 Then
                    r = 1
                End If
            End If
            If r = 1 Then
                DebugPrint("ClassMizuhoE::OrderAllCancelT R:001", "Log.txt")

                ' The title and URL can pass on an expired session, so the home page is loaded and
                ' checked for text that only a logged-in page shows.
                Await DispatchByText("a", "ホーム", 1)
                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)

                Dim resultText As String = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(resultText, "前回ログイン日時", CompareMethod.Text) = 0 Then
                    r = 0
                End If

            End If

            If r = 0 Then
                DebugPrint("ClassMizuhoE::OrderAllCancelT R:002", "Log.txt")

                Await LoginT()
                ' LoginT reports -1 for a refused login, 8 for a system error and 9 for a timeout.
                ' Each leaves with errmess set.
                If ReturnCd = 8 Or ReturnCd = -1 Then
                    errmess = "失敗(ログインエラー)"
                    ' Exit Try jumps past the loop to the final log line and FinishSW, so the
                    ' caller sees errmess with nothing cancelled.
                    Exit Try
                End If
                If ReturnCd = 9 Then
                    errmess = "失敗(IE TimeOut)"
                    Exit Try
                End If
                Await Sleep(m_option_sleep)
            End If

            DebugPrint("ClassMizuhoE::OrderAllCancelT R:003", "Log.txt") '画面遷移

            Await DispatchByText("a", "申込・取消・抽選結果照会", 1)   '申込・取消・抽選結果照会
            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)

            ' The script returns after its first click, so each pass cancels at most one
            ' application. The next pass searches whatever page the confirmation led to.
            Do 'Start Loop for Each Records

                DebugPrint("ClassMizuhoE::OrderAllCancelT R:004", "Log.txt")

                'h2の直後にあるテーブルを取得
                Dim script As String =
        "
        (function() {
            const targetH2 = Array.from(document.querySelectorAll('h2'))
                .find(h => h.textContent.trim() === '抽選申込済銘柄一覧');
            if (!targetH2) return 'h2 not found';

            let next = targetH2.nextElementSibling;
            while (next && next.tagName !== 'TABLE') {
                const tbl = next.querySelector('table');
                if (tbl) {
                    next = tbl;
                    break;
                }
                next = next.nextElementSibling;
            }
            if (!next || next.tagName !== 'TABLE') return 'table not found';
            const table = next;

            const tbodys = table.querySelectorAll('tbody.list');
            for (const tbody of tbodys) {
                const trs = tbody.querySelectorAll('tr');
                for (const tr of trs) {
                    const td = tr.querySelector('td');
                    if (!td) continue;

                    const a = td.querySelector('a');
                    if (!a) continue;

                    if (a.textContent.trim() === '抽選申込取消') {
                        a.click();
                        return 'clicked';
                    }
                }
            }
            return 'notfound';
        })();
    "
                ' The script finds the h2 whose trimmed text matches exactly. It walks the
                ' following siblings to a table, either a sibling or one nested inside it. It then
                ' scans rows of tbody.list for a first-cell link reading the cancel label.
                Dim scriptResult As String = Await view2.ExecuteScriptAsync(script)
                ' ExecuteScriptAsync returns a JSON-encoded string, so the quotes are stripped
                ' before comparing. The loop ends on any answer but "clicked", so also on a page
                ' without the list.
                If scriptResult.Replace("""", "") <> "clicked" Then
                    DebugPrint("ClassMizuhoE::OrderAllCancelT R:005", "Log.txt") '全解除完了
                    Exit Do
                End If

                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)

                DebugPrint("ClassMizuhoE::OrderAllCancelT R:007", "Log.txt") '取引パスワード入力

                ' SerializeObject turns the PIN into a quoted, escaped JavaScript string literal,
                ' so quotes in it cannot break the script.
                Await view2.ExecuteScriptAsync("document.querySelector('#passwd').value=" & JsonConvert.SerializeObject(m_pin) & ";")

                DebugPrint("ClassMizuhoE::OrderAllCancelT R:008", "Log.txt") '次へボタンをクリック

                ' A synthetic MouseEvents click is dispatched on the proceed button to move on to
                ' the confirmation page.
                Await view2.ExecuteScriptAsync("e=document.querySelector('.btn-proceed');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete("contentinfo", 0, 0)
                Await Sleep(m_option_sleep)

                DebugPrint("ClassMizuhoE::OrderAllCancelT R:009", "Log.txt") '確認ボタンをクリック

                ' The body markup comes back JSON-encoded, and ConvHTML converts it before the
                ' text checks.
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                html = ConvHTML(html)

                ' InStr without a compare argument follows Option Compare Text, so this match
                ' ignores case and width.
                ret = InStr(html, "取引パスワードを入力してください")
                If ret > 0 Then
                    MsgBox("取引パスワードが空のため失敗しました。")
                    DebugPrint("ClassMizuhoE::OrderAllCancelT R:010", "Log.txt") 'パスワード間違い
                    errmess = "失敗(パスワード)"
                    ' result -2 flags a password failure, and leaving the Try abandons the loop.
                    ' Applications cancelled in earlier passes stay cancelled.
                    result = -2
                    Exit Try
                End If

                ret = InStr(html, "取引パスワードに誤りがあります")
                If ret > 0 Then
                    MsgBox("取引パスワードに誤りがあるため失敗しました。")
                    errmess = "失敗(パスワードNG)"
                    result = -2
                    Exit Try
                End If

                ' The second proceed click submits the confirmation for this one application.
                Await view2.ExecuteScriptAsync("e=document.querySelector('.btn-proceed');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete("contentinfo", 0, 0)
                Await Sleep(m_option_sleep)

            Loop 'End Loop for Each Records
            DebugPrint("ClassMizuhoE::OrderAllCancelT R:011", "Log.txt")

        Catch ex As Exception
            DebugPrint("ClassMizuhoE::OrderAllCancelT R:100", "Log.txt")
            ' An exception sets ReturnCd to 8 and writes the message to mess, not errmess.
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
        End Try

        DebugPrint("ClassMizuhoE::OrderAllCancelT R:099", "Log.txt")
        ' This sits outside the Try, so FinishSW becomes 1 after success, early exits and
        ' exceptions alike.
        FinishSW = 1

    End Function

End Class
