' Reports the IPO book-building status of each stock listed on the brokerage site's IPO page, as
' text lines of the form "code,label". The method first makes sure the embedded browser shows a
' logged-in session on the domestic-stock area and logs in again if it does not. It then opens the
' IPO list and runs a page script that returns the status cells of each stock as JSON. Those cells
' are sorted into labels such as 当選, 落選 or 申込中 and joined into Plist. The outcome is passed back
' through shared fields (Plist, errmess, mess, result), and FinishSW is set to 1 when the method
' ends.
Option Compare Text
Option Strict Off
Option Explicit On

Partial Public Class ClassSBIPCE
	Inherits ClassBase
	Implements IClassSbiE
	''' <summary>
	''' The method returns only a Task, so callers read Plist and errmess. Every exit jumps to or
	''' falls through to alldone, including caught exceptions, so FinishSW is set on every path.
	''' </summary>
	Public Async Function GetIPOPOSubscribeStatusT(a区分 As String) As Task
		Dim n As Integer
        Dim strtkcd As String
		Dim subscribeCell As String
		Dim intentCell As String
		Dim lotteryCell As String
		Dim purchaseCell As String
		Dim kekka As String
		Dim html As String
        Dim logined As Integer

        ' Plist is cleared before any browser work, so an early exit never leaves stale pairs from
        ' an earlier call.
        Plist = ""
	Try
        DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000")
        If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If
        ' logined is a 0/1 flag. It becomes 1 only if the page lacks the login prompt text, the
        ' URL is on the brokerage domain and the last-account check reports no different account.
        logined = 0
        If ModuleUnion.Form.Visible = True Then
            DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-01")
            ' ExecuteScriptAsync returns the script's value JSON-encoded, and InStr searches that
            ' encoded text for the login prompt.
            Dim html1 As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            Dim CurrentURL As String = view2.CoreWebView2.Source
            If InStr(html1, "お客様サイトへログイン", CompareMethod.Text) = 0 And InStr(CurrentURL, "sbisec.co.jp", CompareMethod.Text) > 0 And Not IsLastSbiProcessLoginAccountDifferent() Then
                logined = 1
            End If
        End If
        If logined = 1 Then
            DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-02")
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")
            ' If any of the three home-page markers is missing, the home navigation is clicked and
            ' the body text is read again. The domestic-stock check below then runs against a
            ' known page.
            If InStr(html, "ログイン履歴", CompareMethod.Text) = 0 Or InStr(html, "保有資産評価", CompareMethod.Text) = 0 Or InStr(html, "重要なお知らせ", CompareMethod.Text) = 0 Then
                Await view2.ExecuteScriptAsync("document.querySelector('#home-global-nav')?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")
            End If
            If Not InStr(html, "国内株式", CompareMethod.Text) = 0 Then
                Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav')?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If
            ' This is the final test: the session counts as usable only when the body text shows
            ' the domestic-stock label. Otherwise logined drops to 0 and a full login follows.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
            If InStr(html, "国内株式", CompareMethod.Text) = 0 Then
                logined = 0
            Else
                logined = 1
            End If
        End If
        If logined = 0 Then
            DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-03")
            Await LoginT()
            ' After login, ReturnCd 8 reuses the login's errmess as mess and 9 marks a timeout.
            ' Both set result to -2 and skip straight to alldone.
            If ReturnCd = 8 Then
                mess = errmess
                result = -2
                GoTo alldone
            ElseIf ReturnCd = 9 Then
                mess = "失敗(IE TimeOut)"
                result = -2
                GoTo alldone
            End If
            Await Sleep(m_option_sleep)
            Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav')?.click();")
            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)
        End If

		DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:002")
		Plist = ""
        errmess = ""
        Await NavigateSbiIpoTradeT()
		Await EdgeComplete(確認文, 0, 0)
		' The same ReturnCd codes are checked after opening the IPO page, but here only errmess is
		' set, and result stays unchanged.
		If ReturnCd = 8 Then
			DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT 新規上場株式ブックビルディング timeout")
			errmess = "失敗(新規上場株式ブックビルディング timeout)"
			GoTo alldone
		ElseIf ReturnCd = 9 Then
			DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT 新規上場株式ブックビルディング 見つからず")
			errmess = "失敗(新規上場株式ブックビルディング 見つからず)"
			GoTo alldone
		End If
		Await Sleep(m_option_sleep)
		' There is a single retry. If the list is not ready, the menu path is clicked, the method
		' waits once more and checks again. A second failure ends the method with an error
		' message.
		If Not Await WaitForSbiIpoListT() Then
            If Await ClickSbiIpoActionT("", "IPO・PO取引トップ|新規上場株式ブックビルディング|" & "購入意思表示") Then
				Await EdgeComplete("", 0, 0)
			End If
			If Not Await WaitForSbiIpoListT() Then
				errmess = "失敗(IPO申込一覧を確認できません)"
				DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT " & errmess)
				GoTo alldone
			End If
		End If '一覧待機
		DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:003")

		' The script returns an array of {code, texts, subscribeText, lotteryText, purchaseText,
		' purchaseIntentText}. A code must be four digits or three digits plus an uppercase
		' letter, for example "1234" or "123A". The code is taken from the card subtitle. If that
		' fails, it comes from a single p_cd/cd link parameter, and if that fails, from a single
		' code in the headings. Any ambiguity gives '' and the table is skipped. Parent elements
		' are searched only while they hold exactly this one table.
		Dim script As String = "
            (function() {
            const tableSelector = 'table.switchTable, [role=table][aria-label=switchTable]';
            const codeFormat = /^(?:\d{4}|\d{3}[A-Z])$/;
            const text = e => (e ? (e.innerText || e.textContent || '').trim().replace(/\s+/g, ' ') : '');
            const linkCode = e => {
                if (!e.href) return '';
                const params = new URL(e.href, document.baseURI).searchParams;
                const code = params.get('p_cd') || params.get('cd') || '';
                return codeFormat.test(code) ? code : '';
            };
            const cardCode = e => {
                const stock = text(e.querySelector('.stock-title-item .text-sub')).split(' ')[0];
                if (codeFormat.test(stock)) return stock;
                const codes = new Set(Array.from(e.querySelectorAll('a[href]'), linkCode).filter(Boolean));
                if (codes.size) return codes.size === 1 ? codes.values().next().value : '';
                for (const h of e.querySelectorAll('h1,h2,h3,h4,h5,h6,[role=heading]')) {
                    for (const m of text(h).matchAll(/(?:^|[^0-9A-Z])(\d{4}|\d{3}[A-Z])(?=$|[^0-9A-Z])/g)) codes.add(m[1]);
                }
                return codes.size === 1 ? codes.values().next().value : '';
            };
    
                let results = [];
                const add = (code, table, oldTexts) => {
                    let values = {subscribeText:'', lotteryText:'', purchaseText:'', purchaseIntentText:''};
                    const cellSelector = 'td,[role=cell],[role=gridcell]';
                    const setValue = (header, cell) => {
                        if (!cell) return;
                        const h = text(header).replace(/\s/g, '');
                        const d = text(cell);
                        if (h.includes('ブックビル申込内容')) values.subscribeText = d;
                        else if (h.includes('抽選結果')) values.lotteryText = d;
                        else if (h.includes('購入意思表示内容')) values.purchaseIntentText = d;
                        else if (h.includes('購入結果')) values.purchaseText = d;
                    };
                    table.querySelectorAll('tr,[role=row]').forEach(row => {
                        const headers = row.querySelectorAll('th,[role=rowheader],[role=columnheader]');
                        for (const header of headers) {
                            const cell = header.nextElementSibling;
                            if (cell?.matches(cellSelector)) setValue(header, cell);
                        }
                        if (!headers.length) {
                            const cells = row.querySelectorAll(cellSelector);
                            setValue(cells[0], cells[1]);
                        }
                    });
                    results.push({code:code, texts:oldTexts || [], subscribeText:values.subscribeText,
                        lotteryText:values.lotteryText, purchaseText:values.purchaseText,
                        purchaseIntentText:values.purchaseIntentText});
                };
                const tables = document.querySelectorAll(tableSelector);
                for (const table of tables) {
                    let code = cardCode(table);
                    for (let parent = table.parentElement; !code && parent && parent !== document.body; parent = parent.parentElement) {
                        if (parent.querySelectorAll(tableSelector).length !== 1) break;
                        code = cardCode(parent);
                    }
                    if (code) add(code, table, []);
                }
                if (results.length === 0) {
                    let anchors = document.querySelectorAll('a[name]');
                    for (let i = 0; i < anchors.length; i++) {
                        let tbl = anchors[i].nextElementSibling;
                        let innerTable = tbl && tbl.querySelector('table table');
                        const code = anchors[i].getAttribute('name');
                        if (!innerTable || !codeFormat.test(code)) continue;
                        add(code, innerTable, Array.from(innerTable.querySelectorAll('td'), text));
                    }
                }

                return results;
            })();
            "

		' Cell values are matched by header text: each header supplies the label for its next
		' sibling cell, and a row without headers uses its first cell as the label and its second
		' as the value. Only if no table yields a code does the script read the named-anchor
		' layout, which also keeps every td text in texts.
		Dim json As String = Await view2.ExecuteScriptAsync(script)
		Dim entries As List(Of StockEntry) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of
			    System.Collections.Generic.List(Of StockEntry))(json)

        ' If no stock was found, the method ends with Plist and errmess both empty. The JSON
        ' "null" also leads here, because it deserializes to Nothing.
        If entries Is Nothing OrElse entries.Count = 0 Then
            DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT IPO申込状況の取得銘柄数=0")
            GoTo alldone
        End If
		' An exception inside the loop is caught here and discarded. Plist keeps the pairs built
		' before it, and errmess stays empty.
		Try
            Dim nn As Integer
            Dim entry As StockEntry
            n = 0
            For Each entry In entries
                For nn = 0 To entry.texts.Count - 1
                Next
                strtkcd = entry.code
                ' The named fields are preferred. Only when all four are empty does the code fall
                ' back to fixed positions in texts, which needs at least 24 cells (indexes 13, 17,
                ' 21 and 23); shorter entries are skipped.
                If entry.subscribeText <> "" Or entry.lotteryText <> "" Or entry.purchaseText <> "" Or entry.purchaseIntentText <> "" Then
                    subscribeCell = entry.subscribeText
                    lotteryCell = entry.lotteryText
                    purchaseCell = entry.purchaseText
                    intentCell = entry.purchaseIntentText
                Else
                    If entry.texts.Count < 24 Then Continue For
                    subscribeCell = entry.texts(13)
                    lotteryCell = entry.texts(17)
                    purchaseCell = entry.texts(23)
                    intentCell = entry.texts(21)
                End If
                kekka = ""
                ' A purchase cell of 繰上ならず takes priority over any lottery text.
                If purchaseCell = "繰上ならず" Then
                    kekka = "繰上ならず"
                ElseIf Left(lotteryCell, 2) = "当選" And (InStr(lotteryCell, "補欠当選", CompareMethod.Text) > 0) Then
                    kekka = "当選/補欠当選"
                ElseIf Left(lotteryCell, 2) = "当選" Then
                    ' InStr uses text comparison, following Option Compare Text. If the intent
                    ' cell contains the whole lottery text, the stock counts as bought. For
                    ' example, lottery "当選 100株" with intent "当選 100株 購入" gives 購入済, while an
                    ' empty intent gives 当選.
                    If Not InStr(intentCell, lotteryCell) = 0 Then
                        kekka = "購入済"
                    Else
                        kekka = "当選"
                    End If
                ElseIf Left(lotteryCell, 4) = "補欠当選" Then
                    If Not InStr(intentCell, lotteryCell) = 0 Then
                        kekka = "購入済"
                    Else
                        kekka = "補欠当選"
                    End If
                ElseIf Left(lotteryCell, 2) = "落選" Then
                    kekka = "落選"
                ElseIf Left(lotteryCell, 5) = "抽選対象外" Then
                    kekka = "抽選対象外"
                Else
                    ' This branch is reached when the lottery text has none of the known prefixes,
                    ' such as before the drawing. The pattern also matches an empty string, so a
                    ' purchase cell with anything besides dashes or whitespace means 購入済.
                    ' Otherwise a real subscribe value means 申込中. If both cells are blank or
                    ' dashes, kekka stays empty and the stock is left out.
                    If Not System.Text.RegularExpressions.Regex.IsMatch(purchaseCell, "^[-‐−－―–—\s]*$") Then
                        kekka = "購入済"
                    Else
                        If Not System.Text.RegularExpressions.Regex.IsMatch(subscribeCell, "^[-‐−－―–—\s]*$") Then
                            kekka = "申込中"
                        End If
                    End If
                End If
                If kekka <> "" Then
                    DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:004")
                    ' n marks that a pair was already written, so only later pairs get a leading
                    ' CrLf. For example, two stocks give "1234,当選" CrLf "5678,落選".
                    If n = 0 Then
                        Plist = strtkcd & "," & kekka
                        n = 1
                    Else
							Plist = Plist & vbCrLf & strtkcd & "," & kekka
						End If
					End If 'kekka
            Next
        Catch ex As Exception
        End Try
	Catch ex As Exception
		' An exception in the outer block clears Plist, so this path never returns a partial list.
		' errmess carries the exception message.
		DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:005")
		Plist = ""
		errmess = "システムエラー(" & ex.Message & ")"
	End Try
alldone:
	' FinishSW = 1 marks that processing has ended, whether it ended in success, in a GoTo exit or
	' in a caught exception.
	FinishSW = 1
	DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:006")
End Function
End Class
