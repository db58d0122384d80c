' Submits an IPO lottery application for one stock code by driving the broker's site in a WebView2
' control, with each page step followed by EdgeComplete and a Sleep of m_option_sleep. An existing
' session is reused if it still looks logged in; otherwise LoginT runs first. The code then opens
' the IPO/PO list and clicks the stock's apply link, passes the optional contract-document and
' prospectus pages, and confirms. Unless in test mode, it then enters the trading password and
' reads the result page. Outcomes go to the shared fields result, mess and errmess, and FinishSW
' is set at the end.
Option Compare Text
Option Strict Off
Imports Microsoft.Web.WebView2.WinForms
Imports System.Threading
Imports Newtonsoft.Json

Partial Public Class ClassNomuraE
	Inherits ClassBase
	Implements IClassNomuraE

	'［画面項目名］　：　ＩＰＯ／ＰＯ
	Public Async Function OrderIPOPOT(a区分, aCode, a株数, avalue, aIPOPoint) As Task
		Dim ret1 As Integer
		Dim ret2, title, buf As String
		Dim ret3 As Integer

		DebugPrint("ClassNomuraE::OrderIPOPOt R:000", "Log.txt")
		mess = ""
		Try
			If AssignForm("野村", m_userid, m_pass, m_meigi, Me) Then Await InitializeAsync()
			' ret1 is a flag: 1 means the open session can be reused, 0 forces a login; a hidden
			' form always counts as logged out.
			ret1 = 0
			If Form.Visible Then
				title = view2.CoreWebView2.DocumentTitle
				buf = view2.CoreWebView2.Source

				If title <> "ログイン | 野村證券" And InStr(buf, "https://hometrade.nomura.co.jp/web/", CompareMethod.Text) > 0 Then
					ret1 = 1
				Else
					ret1 = 0
				End If
			End If

			' The title and address check can pass on a stale page, so the top page is opened and
			' its text must contain the asset summary heading.
			If ret1 = 1 Then
				Await DispatchByText("a", "トップ", 1)
				Await EdgeComplete("ログイン日時", 0, 0)
				Await Sleep(m_option_sleep)
				ret2 = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")

				If InStr(ret2, "お預り資産状況", CompareMethod.Text) = 0 Then
					ret1 = 0
				End If
			End If

			If ret1 = 0 Then
				Await LoginT()
				' ReturnCd from LoginT: 8 or -1 is a login failure (result -2), 9 is a timeout
				' (result -1), and any other value continues.
				If ReturnCd = 8 Or ReturnCd = -1 Then
					errmess = "失敗(ログインエラー)"
					result = -2
					GoTo JUMP_LAB
				ElseIf ReturnCd = 9 Then
					errmess = "失敗(IE TimeOut)"
					result = -1
					GoTo JUMP_LAB
				Else
					Await Sleep(m_option_sleep)
				End If
			End If

			DebugPrint("ClassNomuraE::OrderIPOPOt R:001", "Log.txt")
			Await DispatchByText("a", "IPO/PO", 1)
			Await EdgeComplete("IPO/PO銘柄一覧", 0, 0)
			Await Sleep(m_option_sleep)

			ret2 = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")

			' ExecuteScriptAsync returns the text JSON-encoded, so line breaks arrive as a literal
			' backslash-n; both that form and real breaks are removed so the heading and code
			' search runs on one unbroken line.
			ret2 = Replace(ret2, "\n", "")
			ret2 = Replace(ret2, vbLf, "")
			ret2 = Replace(ret2, vbCr, "")
			ret2 = Replace(ret2, vbCrLf, "")
			ret3 = InStr(ret2, "IPO（新規公開株式）銘柄")

			DebugPrint("ClassNomuraE::OrderIPOPOt R:001-1", "Log.txt")
			' buf is only logged; when ret3 is 0 it is the whole text.
			buf = Right(ret2, Len(ret2) - ret3)
			DebugPrint(buf, "Log.txt")

			' The search starts at the IPO section heading, so a code that only appears earlier on
			' the page, or on a page without the heading, does not count.
			If ret3 = 0 OrElse InStr(ret3, ret2, "IPO" & aCode) <= 0 Then
				errmess = "失敗(該当銘柄が見つかりません)"
				result = -1
				GoTo JUMP_LAB
			End If

			DebugPrint("ClassNomuraE::OrderIPOPOt R:002", "Log.txt")
			' 該当行で抽選申込を探す
			js.Length = 0
			' The script's last expression, isw, is its return value: 0 no cell has a link with
			' this code, 1 the first link was the apply link and was clicked, 2 already applied, 3
			' the row exists but its first link is neither; only the first matching cell is
			' examined because of the break.
			js.AppendLine("isw=0;")
			js.AppendLine("td = document.getElementsByClassName('action multiple');")
			js.AppendLine("for(var i = 0; i < td.length; i++){")
			js.AppendLine("	if( td[i].innerHTML.indexOf('migrCd=" & aCode & "') == -1 ){")
			js.AppendLine("		// no work")
			js.AppendLine("	}else{")
			js.AppendLine("		isw=3;")
			js.AppendLine("		atag = td[i].getElementsByTagName('a');")
			js.AppendLine("		if(atag[0].innerText == '抽選申込'){")
			js.AppendLine("			isw=1;")
			js.AppendLine("			atag[0].click();")
			js.AppendLine("		}else if(atag[0].innerText == '抽選申込取消'){")
			js.AppendLine("			isw=2;")
			js.AppendLine("		}")
			js.AppendLine("		break;")
			js.AppendLine("	}")
			js.AppendLine("}")
			js.AppendLine("isw;")

			' 未保有や需要申告を受付けていない場合、又は需抽選申込済の場合、ボタンclickが存在しないため
			' ExecuteScriptAsync()の結果をみて処理する

			ret2 = Await view2.ExecuteScriptAsync(js.ToString())

			' Case 1 falls through to continue; Exit Try lands on JUMP_LAB, so FinishSW is still
			' set.
			Select Case CInt(ret2)
				Case 0	' 該当銘柄の行が無い場合
					DebugPrint("ClassNomuraE::GetPositionList R:007", "Log.txt")
					errmess = "失敗(銘柄コードが見つかりません)"
					result = -1
					Exit Try
				Case 2	' 抽選申込済の場合
					DebugPrint("ClassNomuraE::GetPositionList R:007", "Log.txt")
					errmess = "失敗(指定銘柄は需抽選申込済です)"
					result = -1
					Exit Try
				Case 3	' 需要申告を受付けていない場合
					DebugPrint("ClassNomuraE::GetPositionList R:007", "Log.txt")
					errmess = "失敗(指定銘柄の需要申告を受け付けていません)"
					result = -1
					Exit Try
			End Select

			Await EdgeComplete("", 0, 0)
			Await Sleep(m_option_sleep)

			' This page appears only when the title matches; each input's type is read one call at
			' a time, and the JSON quotes are stripped before comparing with checkbox.
			If view2.CoreWebView2.DocumentTitle = "取引注意事項・契約締結前書面 | 野村證券" Then

				DebugPrint("ClassNomuraE::OrderIPOPOt R:003", "Log.txt")
				' 「新規公開株式のお取引について（契約締結前交付書面）［状況：未閲覧］」クリック
				Await DispatchByText("a", "新規公開株式のお取引について（契約締結前交付書面）", 1)
				Await Sleep(m_option_sleep)

				ret2 = Await view2.ExecuteScriptAsync("document.getElementsByTagName('input').length;")

				For i As Integer = 0 To CInt(ret2) - 1

					txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('input')[" & i & "].type;")

					If Replace(txt, """", "") = "checkbox" Then

						Await view2.ExecuteScriptAsync("document.getElementsByTagName('input')[" & i & "].click();")

					End If

				Next

				' The submit button gets a synthetic click event (not bubbling, cancelable) rather
				' than a direct click() call.
				Await view2.ExecuteScriptAsync("var e=document.querySelector('#rmfTrdStkIpoDofNoticeWebDto > div.row > div > button');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
				Await EdgeComplete("", 0, 0)
				Await Sleep(m_option_sleep)
			End If

			If view2.CoreWebView2.DocumentTitle = "IPO/PO目論見書 | 野村證券" Then

				DebugPrint("ClassNomuraE::OrderIPOPOt R:004", "Log.txt")
				' 「閲覧書類（未閲覧）」をクリック
				ret2 = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a').length;")

				For i As Integer = 0 To CInt(ret2) - 1

					' A link counts as a document link when the text three levels above it
					' contains the document label; every such link is clicked before the agreement
					' button.
					txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & i & "].parentElement.parentElement.parentElement.innerText;")

					If InStr(txt, "閲覧書類") > 0 Then

						Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & i & "].click();")

					End If

				Next

				Await Sleep(m_option_sleep)

				Await view2.ExecuteScriptAsync("var e=document.querySelector('#rmfTrdStkIpoPspAgreemWebDto > div.row > div > button');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
				Await EdgeComplete("", 0, 0)
				Await Sleep(m_option_sleep)
			End If

			DebugPrint("ClassNomuraE::OrderIPOPOt R:005", "Log.txt")
			' This confirm button is pressed once here to reach the confirmation page, and the
			' same selector is pressed again after the password is filled.
			Await view2.ExecuteScriptAsync("var e=document.querySelector('#rmfTrdStkIpoDofWebDto > div.row.row-reverse > div.col-12.align-l.align-sd-c > button');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
			Await EdgeComplete("", 0, 0)
			Await Sleep(m_option_sleep)

			txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

			' The confirmation page's HTML is scanned for the buying-power and review warnings
			' before any password is entered.
			If InStr(txt, "株式買付可能額を確認してください") > 0 Then
				errmess = "失敗(買付可能額を超えています)"
				result = -1
				GoTo JUMP_LAB
			End If

			If InStr(txt, "以下の内容をご確認ください。") > 0 Then
				errmess = "失敗(申込内容を確認ください)"
				result = -1
				GoTo JUMP_LAB
			End If

			DebugPrint("ClassNomuraE::OrderIPOPOt R:006", "Log.txt")

			' Test mode stops before the password, reporting result 1 without submitting.
			If m_option_Testmode Then
				GoTo JUMP_LAB_B
			End If

			DebugPrint("ClassNomuraE::OrderIPOPOt R:007", "Log.txt")
			' 取引パスワード
			Await view2.ExecuteScriptAsync("var e=document.getElementsByName('trhkPswd')[0];e.value=" & JsonConvert.SerializeObject(m_pin) & ";")
			Await view2.ExecuteScriptAsync("var e=document.querySelector('#rmfTrdStkIpoDofWebDto > div.row.row-reverse > div.col-12.align-l.align-sd-c > button');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
			Await EdgeComplete("", 0, 0)
			Await Sleep(m_option_sleep)

			ret2 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

			' Without the acceptance text, result stays -1; only the first box-error element is
			' read, a password error gives -2, and an empty message leaves errmess as it was.
			If InStr(ret2, "抽選申込を受け付けました") > 0 Then
				DebugPrint("ClassNomuraE::OrderIPOPOt R:008", "Log.txt")
				mess = "成功"
				result = 1
			Else
				DebugPrint("ClassNomuraE::OrderIPOPOt R:009", "Log.txt")
				result = -1
				ret2 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementsByClassName('box-error');e.length;")
				ret3 = CInt(ret2)
				If ret3 > 0 Then
					txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementsByClassName('box-error')[0];e.innerText;")
					txt = Replace(txt, """", "")
					If InStr(txt, "取引パスワードに誤りがあります") > 0 Then
						errmess = "失敗(取引パスワード不正)"
						result = -2
						GoTo JUMP_LAB
					ElseIf txt = "" Then
						' nop
					Else
						errmess = "失敗(" + txt + ")"
						result = -1
						GoTo JUMP_LAB
					End If
				End If
			End If

			' Skips the test-mode block so a real submission never reports test success.
			GoTo JUMP_LAB

JUMP_LAB_B:
			DebugPrint("ClassNomuraE::OrderIPOPOt R:010", "Log.txt")
			mess = "テスト成功"
			result = 1
			Exit Try

		Catch ex As Exception
			DebugPrint("ClassNomuraE::GetPositionList R:011", "Log.txt")
			errmess = "システムエラー(" & ex.Message & ")"
			' Any exception, including a CInt failure on a script result, gives result 0.
			result = 0
		End Try
JUMP_LAB:
		DebugPrint("ClassNomuraE::OrderIPOPOt R:012", "Log.txt")
		' Reached on every exit path: the GoTo jumps, Exit Try and the Catch all end here.
		FinishSW = 1
	End Function
End Class
