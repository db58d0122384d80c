' Automates one IPO book-building subscription in the embedded WebView2 browser and reports the
' outcome through the shared mess, errmess, result, ReturnCd and FinishSW fields. The single
' method reuses an open logged-in session or logs in, opens the IPO trading tab, and clicks the
' subscribe action for the given code, passing through an approval screen when the page shows one.
' It then fills quantity, price, points and PIN with one injected script and waits for the
' confirmation page. It compares the code, share count, price and points shown there with what it
' requested before pressing the final button. Page state is read by scripts run through
' ExecuteScriptAsync, whose JSON-encoded results are decoded and matched against fixed Japanese
' page texts, so the order of navigation, waits and checks matters; Option Compare Text makes the
' = and <> string comparisons below case-insensitive.
Option Compare Text
Option Strict Off
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports ralvoBex.ModuleUnion

Partial Public Class ClassSBIPCE
    Inherits ClassBase
    Implements IClassSbiE


    ''' <summary>
    ''' Parameters are untyped and so arrive as Object. The code treats aCode as a four-character
    ''' code and a株数 as the share count, with 0 plus a positive a金額 meaning the count is derived
    ''' from the amount. avalue is the price, with 0 selecting the strike-price option; aIPOPoint is
    ''' the points to use, with -1 meaning all current points; a口座type is the account tab to click.
    ''' result ends as 1 on success, 0 when a step timed out or the outcome is unclear, -1 on a
    ''' page-level failure, and -2 on login or system errors.
    ''' </summary>
    Async Function OrderIPOPOT(ByVal a区分, ByVal aCode, ByVal a株数, ByVal avalue, ByVal aIPOPoint, ByVal a金額, ByVal a口座type) As Task

        ' Both message fields are cleared so text from a previous call cannot appear in this
        ' call's result.
        mess = ""
        errmess = ""


        Try
            DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000", "Log.txt")
            'AssignForm
            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) = False Then GoTo RL0

            'Initialize
            Await InitializeAsync()

' Reached directly when AssignForm returns False, which skips InitializeAsync; the session check
' below runs either way.
RL0:

            ' rc0 becomes 1 only when the visible browser shows a page without the login prompt,
            ' on the expected domain, and the last login was not for a different account; 0 forces
            ' a fresh login further down.
            Dim rc0 = 0
            If Form.Visible = True Then
                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-01", "Log.txt")
                Dim strResult = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim url = view2.CoreWebView2.Source

                If InStr(strResult, "お客様サイトへログイン", CompareMethod.Text) = 0 And
                   InStr(url, "sbisec.co.jp", CompareMethod.Text) > 0 And
                   Not IsLastSbiProcessLoginAccountDifferent() Then

                    rc0 = 1
                End If


            End If


            ' An apparently logged-in session is still checked: the home page is recognised by
            ' three headings, and if any is missing the home button is clicked and the page
            ' re-read before looking for the domestic stock menu.
            If rc0 = 1 Then
                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-02", "Log.txt")

                Dim strResult = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")

                If Not (InStr(strResult, "ログイン履歴", CompareMethod.Text) <> 0 And
                    InStr(strResult, "保有資産評価", CompareMethod.Text) <> 0 And
                       InStr(strResult, "重要なお知らせ", CompareMethod.Text) <> 0) Then
                    '' HOMEとして画面表示されていなければ

                    '' HOMEボタンを押下する
                    Await view2.ExecuteScriptAsync($"document.querySelector('#home-global-nav')?.click();")

                    ''??? スモールウィンドウで IPO・PO取引タブ　が表示された
                    ''    「IPO・PO取引」メニューを押下する必要がある

                    ''デバッグの為追加　210818

                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)

                    '' 現在の画面イメージを取得する
                    strResult = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")

                End If



                ' Finding the domestic-stock label anywhere in the text triggers a click on its
                ' global nav item, then a wait for the page and the configured pause.
                If InStr(strResult, "国内株式", CompareMethod.Text) <> 0 Then
                    '' 国内株式として画面表示されたら

                    '' 国内株式ボタンを押下する
                    Await view2.ExecuteScriptAsync($"document.querySelector('#domestic-global-nav')?.click();")
                    ''??? スモールウィンドウで IPO・PO取引タブ　が表示された
                    ''    「IPO・PO取引」メニューを押下する必要がある

                    ''デバッグの為追加　210818

                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                End If

                '' 現在の画面イメージを取得する
                strResult = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")

                ' The re-read decides the session's fate: without the domestic-stock label the
                ' code falls back to a full login even though rc0 was 1.
                If InStr(strResult, "国内株式", CompareMethod.Text) = 0 Then
                    '' 国内株式としての画面表示でない場合

                    rc0 = 0
                Else
                    rc0 = 1
                End If
            End If

            ' LoginT sets ReturnCd; the code treats 8 as an error already described in errmess and
            ' 9 as a browser timeout, and both end with result -2 before any IPO page is touched.
            If rc0 = 0 Then

                '' ログインし取引メニュー[国内株式]へ移動する

                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-03", "Log.txt")
                Await LoginT()

                If ReturnCd = 8 Then
                    ''(エラー)
                    mess = errmess
                    result = -2
                    Exit Try
                End If

                If ReturnCd = 9 Then
                    ''(エラー)
                    mess = "失敗(IE TimeOut)"
                    result = -2
                    Exit Try
                End If

                ' After a fresh login the domestic-stock menu is opened explicitly, so both paths
                ' reach the same starting page before the IPO tab is requested.
                Await Sleep(m_option_sleep)

                '' 国内株式ボタンを押下する
                Await view2.ExecuteScriptAsync($"document.querySelector('#domestic-global-nav')?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

            End If

            '' IPO・PO取引タブ押下


            DebugPrint("ClassSBIPCE::OrderIPOPOT R:004", "Log.txt")
            '' 国内株式/IPO・PO取引申込タブを表示
            Await NavigateSbiIpoTradeT()

            ' ReturnCd after navigation and EdgeComplete is checked for 8 and 9; either ends with
            ' result -1, with messages naming the book-building page as timed out or not found.
            Await EdgeComplete(確認文, 0, 0)

            If ReturnCd = 8 Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT 新規上場株式ブックビルディング timeout", "Log.txt")
                errmess = "失敗(新規上場株式ブックビルディング timeout)"
                result = -1
                Exit Try
            End If

            If ReturnCd = 9 Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT 新規上場株式ブックビルディング 見つからず", "Log.txt")
                errmess = "失敗(新規上場株式ブックビルディング 見つからず)"
                result = -1
                Exit Try
            End If

            Await Sleep(m_option_sleep)

            ' The code is validated only after navigation: it must be three digits followed by a
            ' digit or an uppercase letter, so 1234 and 123A pass while 12345 or 123a fail with
            ' result -1.
            DebugPrint("ClassSBIPCE::OrderIPOPOT R:005", "Log.txt")
            '' 対象銘柄名を検索（ブックビルディング）
            If Not Regex.IsMatch(Convert.ToString(aCode), "^\d{3}[\dA-Z]$") Then
                errmess = "失敗(銘柄コードが不正です)"
                result = -1
                Exit Try
            End If

            Dim is_boshuu As Boolean

            ' When the IPO list loads, the row for this code is clicked on an action labelled 申込,
            ' 申し込, 申込む or 申し込む; otherwise ClickSbiIpoActionT gets an empty code and a pattern of
            ' menu labels, and its Boolean is handled the same way.
            If Await WaitForSbiIpoListT() Then
                ''リストをスキャンし、該当銘柄があったら購入ボタンを画面クリックする
                is_boshuu = Await ClickSbiIpoActionT(CStr(aCode), "^申[し]?込(?:む)?$")
            Else

                ''新ルーチンを利用する
                is_boshuu = Await ClickSbiIpoActionT("", "IPO・PO取引トップ|新規上場株式ブックビルディング|購入意思表示")

            End If

            ' A False result is mapped onto ReturnCd 9 so the single check below reports a missing
            ' subscribe link; on success the page load is awaited first.
            If is_boshuu = False Then
                ReturnCd = 9
            Else
                Await EdgeComplete("", 0, 0)
            End If

            ''結果コード判定
            ''   失敗してたらエラーに応じたメッセージをセットしてExit
            ''   成功

            If ReturnCd = 9 Then

                errmess = "失敗(該当銘柄の申込リンク見つからず)"
                result = -1
                Exit Try

            Else
                ''IPO申込リンククリック完了
            End If


            ''↓↓↓↓↓↓↓↓ここから追加 20200103

            ''申込画面初期読み込み完了待ち
            ''IPOの銘柄によって承諾画面を表示する場合もある
            ''それぞれの画面表示を検出するためのループ

            Dim is_ipom申込入力 As Boolean = False

            ' The timeout here is half the configured value with a floor of one second, or five
            ' seconds when none is set: 30000 gives 15000 ms, and 1500 gives max(1000, 750) = 1000
            ' ms.
            Dim s As Long = timeGetTime()

            Dim timeoutMsec As Integer

            If m_option_timeout > 0 Then
                timeoutMsec = Math.Max(1000, CInt(m_option_timeout * 0.5))
            Else
                timeoutMsec = 5000
            End If

            ' Polls every 100 ms for one of two screens: the entry form, recognised by the
            ' #suryo_amount field, or an already-approved screen containing 承諾済み; anything else
            ' keeps waiting until the timeout sets ReturnCd 8.
            Do
                Dim stateJson = Await view2.CoreWebView2.ExecuteScriptAsync(
        "(() => { if (document.querySelector('#suryo_amount')) return 'INPUT'; const text = document.body?.innerText || ''; return text.includes('承諾済み') ? 'APPROVED' : 'WAIT'; })()"
    )
                ' The script result is a JSON-encoded string, so it is decoded before matching the
                ' labels.
                Select Case JsonConvert.DeserializeObject(Of String)(stateJson)
                    Case "INPUT"
                        is_ipom申込入力 = True
                        Exit Do
                    Case "APPROVED"
                        ReturnCd = 1
                        Exit Do
                End Select
                If timeGetTime() - s > timeoutMsec Then
                    ReturnCd = 8
                    Exit Do
                End If
                Await Task.Delay(100)
            Loop

            ' The entry form skips both the approval handling and the second order click; an
            ' approved screen skips only the approval and re-clicks the order action at rl2.
            If is_ipom申込入力 Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:007-1 IPO申込入力画面を検出", "Log.txt")
                GoTo rl3

            ElseIf ReturnCd = 1 Then
                '' 前回承諾後の自動遷移でスキップしたものとする
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:006", "Log.txt")
                GoTo rl2
            ElseIf ReturnCd = 8 Then
                Dim strResult As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                '' 2021/03/27 更新点 ここから↓
                '' ReturnCdをElse句で処理するつもりだったので
                rc0 = Await view2.CoreWebView2.ExecuteScriptAsync($"document.querySelectorAll('#suryo_amount').length;")
                If rc0 = 1 Then
                    DebugPrint("ClassSBIPCE::OrderIPOPOT R:007-1 IPO申込入力画面を検出", "Log.txt")
                    GoTo rl3
                ElseIf InStr(strResult, ">承諾画面\u003C", CompareMethod.Text) > 0 Then
                    ''ここはとおってこない？
                Else
                    ' With neither the entry form nor the approval marker present, the
                    ' subscription page is treated as not shown and the call ends with result -1.
                    DebugPrint("ClassSBIPCE::OrderIPOPOT R:007", "Log.txt")
                    errmess = "失敗(新規上場株式ブックビルディング / 購入意思表示)"
                    result = -1
                    Exit Try
                End If
                '' 2021/03/27 更新点 ここまで↑

            ElseIf ReturnCd = 9 Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:009", "Log.txt")
                errmess = "TimeOut(新規上場株式ブックビルディング / 購入意思表示画面表示)"
                result = -1
                Exit Try
            End If

            '' 承諾ボタンの処理
            '' 承諾ボタンオブジェクト：label[id=approval]

            Await Anchor_click_byText("承諾画面")
            ' After the approval-screen link is clicked, EdgeComplete waits for a page holding the
            ' approval control; ReturnCd 8 then means failure (-1) and 9 means timeout (0).
            Await EdgeComplete("name=approval", 0, 0)
            Await Sleep(m_option_sleep)

            DebugPrint("ClassSBIPCE::OrderIPOPOT R:010", "Log.txt")

            If ReturnCd = 8 Then
                errmess = "失敗(承諾画面表示)"
                result = -1
                Exit Try
            ElseIf ReturnCd = 9 Then
                errmess = "TimeOut(承諾画面表示)"
                result = 0
                Exit Try
            End If

            DebugPrint("ClassSBIPCE::OrderIPOPOT R:011", "Log.txt")
            '' 画面左上の承諾をクリックする

            Await Input_click_byName("approval")

            ' Two waits run in sequence, first for the book-building page title after approval and
            ' then for its footer marker, so the list is rendered before rl2 clicks the order
            ' action again.
            Await EdgeComplete("新規上場株式ブックビルディング / 購入意思表示", 0, 0)
            Await EdgeComplete("FOOTER02", 0, 0)
            Await Sleep(m_option_sleep)


            If ReturnCd = 8 Then
                errmess = "失敗(承諾処理)"
                result = -1
                Exit Try

            ElseIf ReturnCd = 9 Then
                errmess = "TimeOut(承諾処理)"
                result = 0
                Exit Try
            End If

rl1:
            ''↑↑↑↑↑↑↑↑ここまで追加 20200103

rl2:

            '' 該当銘柄があったら購入ボタンを画面クリックする

            Dim is_orderClicked As Boolean

            ' Reached after approval, or directly when the screen was already approved. Clicking
            ' the same code's subscribe action again opens the entry form, and a False result is
            ' reported as no such code or already subscribed.
            DebugPrint("ClassSBIPCE::OrderIPOPOT R:012", "Log.txt")
            is_orderClicked = Await ClickSbiIpoActionT(CStr(aCode), "^申[し]?込(?:む)?$")


            ''   IPOスモールウィンドウが表示される


            '' 該当銘柄の申し込み画面を確認する

            If is_orderClicked = False Then
                errmess = "失敗(該当銘柄なし/既に申込済)"
                result = -1
                Exit Try

            End If

' Every route into the entry form converges here, and EdgeCompleteE must confirm #suryo_amount
' with ReturnCd 1 before anything is typed.
rl3:
            ''予算入力画面スクロールチェック

            DebugPrint("ClassSBIPCE::OrderIPOPOT R:013", "Log.txt")

            '' 予算入力画面が表示されているか確認する

            Await EdgeCompleteE("#suryo_amount", 0, 0)
            If ReturnCd <> 1 Then
                errmess = "失敗(申込入力画面を確認できません)"
                result = -1
                GoTo rtn
            End If

            ' Takes the highest positive, finite numeric value below one billion among the #kakaku
            ' options as the upper price: options 0, 1100 and 1200 yield 1200. It returns 0 when
            ' the select is missing or holds no such value.
            Dim stockJson As String = Await view2.CoreWebView2.ExecuteScriptAsync(
        "(() => { const s=document.querySelector('#kakaku'); if(!s) return 0; const p=Array.from(s.options).map(o=>Number(o.value)).filter(v=>Number.isFinite(v) && v>0 && v<1000000000); return p.length ? Math.max(...p) : 0; })()")
            Dim strZandakaku As String
            Dim strUnit As String
            Dim inputFields() As String

            ' Quotes are stripped in case the value comes back as a JSON string rather than a bare
            ' number.
            strZandakaku = Replace(stockJson, """", "")
            ' Only these two account labels cause a tab click; any other a口座type leaves the
            ' account the page already shows.
            If a口座type = "ジュニアNISA" Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:016", "Log.txt")
                Await ClickByText("div", "ジュニアNISA口座", 0)  ''  なんでIDじゃないんだろう？
            ElseIf a口座type = "総合口座" Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:016-1", "Log.txt")
                Await ClickByText("div", "総合口座", 0)  ''  なんでIDじゃないんだろう？
            End If
            strUnit = ""
            ' Amount-based sizing uses the highest price and the trading unit read from the text
            ' after 売買単位/, given in shares or units, and rounds down to whole units.
            If a株数 = 0 And a金額 > 0 Then
                '' 金額指定の場合

                If IsNumeric(strZandakaku) = False OrElse
                   CDbl(strZandakaku) <= 0 Then

                    errmess = "失敗(仮条件価格を取得できません)"
                    result = -1
                    GoTo rtn
                End If

                Dim strResult = Await view2.CoreWebView2.ExecuteScriptAsync($"var e=document.querySelector('body');e.innerText;")

                Dim st1 = cutoff(strResult, "売買単位/", "株", 1, 0, 0)
                Dim st2 = cutoff(strResult, "売買単位/", "口", 1, 0, 0)
                If IsNumeric(st1) Then
                    strUnit = st1
                ElseIf IsNumeric(st2) Then
                    strUnit = st2
                End If
                ' Example: 500000 yen at 1200 per share with a unit of 100 gives 500000/1200/100 =
                ' 4.17, truncated to 4, so 400 shares; an amount below one unit's cost gives 0.
                a株数 = Math.Truncate(CInt(a金額) / strZandakaku / CInt(strUnit)) * CInt(strUnit)

            End If

            ' ========================================
            'Javascript 
            ' ========================================

            js.Clear()
            ' The injected script receives qty, price, points and PIN as JSON literals, so quotes
            ' or backslashes in them stay inside the string values.
            js.AppendLine("(() => {")
            js.AppendLine("  const qty = " & JsonConvert.SerializeObject(a株数) & ";")
            js.AppendLine("  const price = " & JsonConvert.SerializeObject(CStr(avalue)) & ";")
            js.AppendLine("  const pointRequest = " & JsonConvert.SerializeObject(aIPOPoint) & ";")
            js.AppendLine("  const pin = " & JsonConvert.SerializeObject(m_pin) & ";")
            js.AppendLine("  const one = s => document.querySelectorAll(s).length === 1;")
            ' Each required field must occur exactly once and there must be exactly two useKbn
            ' radios. Otherwise the script returns a 要素不足 message naming the selector and fills
            ' nothing.
            js.AppendLine("  for (const s of ['#suryo', '#suryo_amount', '#kakaku', '#ipoText', '#point_amount', '#inpPass', '#confirmButton']) if (!one(s)) return '要素不足:' + s;")
            js.AppendLine("  if (document.querySelectorAll('input[name=useKbn]').length !== 2) return '要素不足:input[name=useKbn]';")
            ' Input and change events are fired after each value is set, so page scripts listening
            ' for them update their own state.
            js.AppendLine("  const set = e => { e.dispatchEvent(new Event('input', {bubbles:true})); e.dispatchEvent(new Event('change', {bubbles:true})); };")
            js.AppendLine("  const qtyInput = document.querySelector('#suryo');")
            js.AppendLine("  const qtyValue = document.querySelector('#suryo_amount');")
            js.AppendLine("  qtyInput.value = String(qty); qtyValue.value = String(qty); set(qtyInput); set(qtyValue);")
            js.AppendLine("  const priceSelect = document.querySelector('#kakaku');")
            ' Price 0 picks the option whose text mentions the strike price. Any other price must
            ' equal an option value numerically, so 1200 matches a value of "1200"; no match
            ' returns 指定価格なし.
            js.AppendLine("  const priceOption = Number(price) === 0 ? Array.from(priceSelect.options).find(o => o.textContent.includes('ストライクプライス')) : Array.from(priceSelect.options).find(o => Number(o.value) === Number(price));")
            js.AppendLine("  if (!priceOption) return '指定価格なし'; priceSelect.value = priceOption.value; set(priceSelect);")
            js.AppendLine("  const radios = document.querySelectorAll('input[name=useKbn]');")
            js.AppendLine("  const pointInput = document.querySelector('#ipoText');")
            js.AppendLine("  const pointValue = document.querySelector('#point_amount');")
            js.AppendLine("  let points = pointRequest;")
            ' -1 asks for all current points, parsed from text such as 現在: 1,234pt into 1234; any
            ' other negative request is rejected just below.
            js.AppendLine("  if (pointRequest === -1) {")
            js.AppendLine("    const m = (document.querySelector('#pointSection')?.innerText || '').match(/現在\s*[:：]?\s*([\d,]+)\s*pt/);")
            js.AppendLine("    if (!m) return 'ポイント数を取得できません'; points = Number(m[1].replace(/,/g, ''));")
            js.AppendLine("  }")
            js.AppendLine("  if (points < 0) return '指定ポイント不正';")
            ' The first radio is chosen for zero points and the second for any positive count; for
            ' zero the text box is blanked while the amount field still receives "0".
            js.AppendLine("  radios[points === 0 ? 0 : 1].checked = true; set(radios[points === 0 ? 0 : 1]);")
            js.AppendLine("  pointInput.value = points === 0 ? '' : String(points); pointValue.value = String(points); set(pointInput); set(pointValue);")
            js.AppendLine("  const pass = document.querySelector('#inpPass'); pass.value = pin; set(pass);")
            js.AppendLine("  const confirm = document.querySelector('#confirmButton');")
            ' Before clicking, the script re-reads the fields and returns 入力値の設定不一致 if any value
            ' differs from what it set; a disabled confirm button also stops it.
            js.AppendLine("  if (qtyInput.value !== String(qty) || qtyValue.value !== String(qty) || priceSelect.value !== priceOption.value || pointValue.value !== String(points)) return '入力値の設定不一致';")
            js.AppendLine("  if (confirm.disabled) return '確認ボタンが無効';")
            ' The success string has the form OK|quantity|price label|points, which the code
            ' splits and checks after decoding.
            js.AppendLine("  confirm.click(); return ['OK', String(qtyValue.value), priceOption.textContent.trim(), String(pointValue.value)].join('|');")
            js.AppendLine("})()")
            Dim resultj = Await view2.CoreWebView2.ExecuteScriptAsync(js.ToString)
            Dim ipoInputResult As String = JsonConvert.DeserializeObject(Of String)(resultj)
            ' Any result not starting with OK| aborts with the script's own message, or with
            ' 画面応答なし when the result decodes to Nothing.
            If ipoInputResult Is Nothing OrElse Not ipoInputResult.StartsWith("OK|") Then
                errmess = "失敗(申込入力を中断: " & If(ipoInputResult, "画面応答なし") & ")"
                result = -1
                GoTo rtn
            End If

            ' Exactly four fields are expected, so a price label containing a pipe would also fail
            ' this count.
            inputFields = ipoInputResult.Split("|"c)
            If inputFields.Length <> 4 Then
                errmess = "失敗(入力値の確認結果が不正です)"
                result = -1
                GoTo rtn
            End If

            ' ========================================
            'DOMエレメントのチェック
            ' ========================================

            Dim strPriceText As String = inputFields(2)
            ' strPriceText is kept for the confirmation-page comparison, and the echoed quantity
            ' must equal a株数 as text, e.g. "400" for 400.
            Dim strPoint As String = inputFields(3)
            ' inputFields(3) holds the point count echoed by the script, so it must be numeric.
            If inputFields(1) <> a株数.ToString OrElse Not IsNumeric(strPoint) Then
                errmess = "失敗(入力値の設定確認に失敗)"
                result = -1
                GoTo rtn
            End If

            ' ========================================
            ' 入力画面から次の画面へ遷移するまで待つ
            ' ========================================

            Dim moved As Boolean = False
            ' Polls every 250 ms via GoTo until the page shows IPO申込確認 and a visible button whose
            ' label contains 申込. The limit is the configured timeout or 30 seconds, after which
            ' control falls through to big2 with moved still False.
            Dim s2 As Long = timeGetTime()

big1:
            Dim readyJson = Await view2.CoreWebView2.ExecuteScriptAsync(
    "(() => { const text = (document.body?.innerText || '').replace(/\s/g, ''); const buttons = Array.from(document.querySelectorAll('button, input[type=submit], input[type=button]')); const apply = buttons.some(b => { const label = (b.innerText || b.value || '').trim(); const r = b.getBoundingClientRect(); return label.includes('申込') && r.width > 0 && r.height > 0; }); return text.includes('IPO申込確認') && apply ? 'READY' : 'WAIT'; })()")
            Select Case JsonConvert.DeserializeObject(Of String)(readyJson)
                Case "READY"
                    moved = True
                    GoTo big2
            End Select

            ' 一定時間以内に遷移が完了するかチェック
            If timeGetTime() - s2 > If(ClassBase.m_option_timeout > 0, ClassBase.m_option_timeout, 30000) Then
            Else
                Await Task.Delay(250)
                GoTo big1
            End If

big2:
            ' moved is translated into ReturnCd 1 or 8 for the check that follows.
            If moved = True Then
                ReturnCd = 1
            Else
                ReturnCd = 8
            End If

            ''IPO申込確認画面を検出
            DebugPrint("ClassSBIPCE::OrderIPOPOT R:017", "Log.txt")

            If ReturnCd = 1 Then
            Else
                ''WebPageErrorの存在を確認する
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:018", "Log.txt")
                ' Without the confirmation page, text from alert and error elements, cut to 300
                ' characters, is mapped to short messages for known rejections such as a wrong
                ' trading password, unit or price-band errors, and insufficient points; unknown
                ' text is quoted as is.
                Dim errorJson = Await view2.ExecuteScriptAsync(
            "Array.from(document.querySelectorAll('[role=alert], .error, .error-message, .text-sell')).map(e => e.innerText).filter(Boolean).join(' | ').slice(0,300);")
                txt = JsonConvert.DeserializeObject(Of String)(errorJson)
                If txt <> "" Then

                    If InStr(txt, "取引パスワードが間違っています", CompareMethod.Text) <> 0 Then
                        '得にリトライはしない
                        errmess = "失敗(取引パスワード不正)"
                    ElseIf InStr(txt, "申込株数が最低売買単位に達していません", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(申込株数不足)"
                    ElseIf InStr(txt, "申込株数の売買単位が誤っております", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(売買単位不正)"
                    ElseIf InStr(txt, "申込株数を正しく入力して下さい", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(申込株数不正)"
                    ElseIf InStr(txt, "価格が仮条件の範囲外です", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(価格が仮条件の範囲外)"
                    ElseIf InStr(txt, "価格の刻み値が誤っております", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(価格の刻み値不正)"

                    ElseIf InStr(txt, "IPOチャレンジポイントが現在のポイント数を越えています", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(チャレンジポイント不足)"
                    Else
                        errmess = "失敗(" & txt & ")"
                    End If
                    result = -1
                    GoTo rtn

                Else
                    ' With no error text the result is 0 rather than -1, since the page state is
                    ' unknown.
                    If ReturnCd = 9 Then
                        errmess = "Timeout(注文確認画面表示)"
                    Else
                        errmess = "失敗(確認画面を特定できません)"
                    End If

                    result = 0
                    GoTo rtn
                End If
            End If

            ' The confirmation text is compared after removing whitespace and ASCII or full-width
            ' commas, so 1,200 on the page matches 1200.
            Dim resultT = Await view2.CoreWebView2.ExecuteScriptAsync($"document.body.innerText;")

            Dim strT As String = JsonConvert.DeserializeObject(Of String)(resultT)
            Dim confirmCore As String = Regex.Replace(If(strT, ""), "[\s,，]", "")
            Dim shareText As String = a株数.ToString()
            Dim hasCode = confirmCore.Contains(CStr(aCode))
            ' Shares match when 株数 is followed by up to 20 non-digits and then the count, e.g.
            ' 申込株数400株 for 400.
            Dim hasShares = Regex.IsMatch(confirmCore, "(?:申込)?株数[^0-9]{0,20}" & Regex.Escape(shareText))
            Dim priceCore As String = Regex.Replace(If(strPriceText, ""), "[\s,，]", "")
            ' Price 0 accepts a strike-price or market-order label; otherwise either the chosen
            ' option's label or the raw price must appear.
            Dim hasPrice = If(avalue = 0, confirmCore.Contains("ストライクプライス") OrElse confirmCore.Contains("成行"), confirmCore.Contains(priceCore) OrElse confirmCore.Contains(CStr(avalue).Replace(",", "")))
            Dim hasPoint As Boolean
            ' Zero points expects a not-used label within 60 characters of the points heading;
            ' otherwise 使用する and then the echoed count, e.g. 1234, must follow within the given
            ' distances.
            If aIPOPoint = 0 Then
                hasPoint = Regex.IsMatch(confirmCore, "(?:使用)?IPOチャレンジポイント.{0,60}(?:使用しない|未使用)")
            Else
                hasPoint = Regex.IsMatch(confirmCore, "IPOチャレンジポイント.{0,60}使用する.{0,30}" & Regex.Escape(If(strPoint, "")) & "(?:pt|ポイント)?")
            End If

            ' Any mismatch stops before the final button, so a confirmation page that differs in
            ' code, count, price or points is never submitted.
            If Not hasCode OrElse Not hasShares OrElse Not hasPrice OrElse Not hasPoint Then
                errmess = "失敗(確認画面の銘柄・株数・価格・ポイントが一致しません)"
                result = -1
                GoTo rtn
            End If

            ' Test mode ends here with result 1 and no submission.
            If m_option_Testmode Then

                '' IPO申込手続き完了(テスト)
                mess = "テスト成功（確認画面まで・最終申込なし）"
                result = 1
                Exit Try
            End If

            ' 申し込みボタンを押す

            Dim resultApprovedJson = Await view2.CoreWebView2.ExecuteScriptAsync(
        "(() => { const text = (document.body?.innerText || '').replace(/\s/g, ''); if (!text.includes('IPO申込確認')) return 'PAGE_CHANGED'; const buttons = Array.from(document.querySelectorAll('button, input[type=submit], input[type=button]')); const apply = buttons.find(b => { const label = (b.innerText || b.value || '').replace(/\s/g, ''); const r = b.getBoundingClientRect(); return label === '申込' && r.width > 0 && r.height > 0 && !b.disabled; }); if (!apply) return 'BUTTON_NOT_FOUND'; apply.click(); return 'CLICKED'; })()")
            ' The submit script re-checks that the confirmation page is still shown and clicks
            ' only a visible, enabled button labelled exactly 申込; any other reply stops with -1.
            Dim strMessage As String = JsonConvert.DeserializeObject(Of String)(resultApprovedJson)
            If strMessage <> "CLICKED" Then
                errmess = "失敗(最終申込前に画面が変わったか、申込ボタンを確認できません: " & If(strMessage, "画面応答なし") & ")"
                result = -1
                GoTo rtn
            End If

            ' The final wait uses the full configured timeout, or 30 seconds when unset, polling
            ' every 200 ms.
            Dim finalStart As Long = timeGetTime()

            '' IPO申込処理中（申込処理画面or遷移中）

            Dim finalTimeout As Integer
            If m_option_timeout > 0 Then
                finalTimeout = m_option_timeout
            Else
                finalTimeout = 30000
            End If

            Do
                Dim resultJson = Await view2.CoreWebView2.ExecuteScriptAsync(
            "(() => { const text = (document.body?.innerText || '').replace(/\s/g, ''); if (text.includes('IPO申込完了') && (text.includes('申し込みを受け付けました') || text.includes('申込を受け付けました') || text.includes('申し込みを受付けました'))) return 'DONE'; const errors = Array.from(document.querySelectorAll('[role=alert], .error, .error-message, .text-sell')).map(e => (e.innerText || '').trim()).filter(Boolean); return errors.length ? 'ERROR:' + errors.join(' | ').slice(0, 300) : 'WAIT'; })()"
        )
                ' Completion requires IPO申込完了 plus one of three acceptance phrasings. Error
                ' elements end the call with -1, and a timeout gives 0 because the order may
                ' already have been accepted.
                strMessage = JsonConvert.DeserializeObject(Of String)(resultJson)
                If strMessage = "DONE" Then
                    mess = "成功"
                    result = 1
                    Exit Try
                ElseIf strMessage IsNot Nothing AndAlso strMessage.StartsWith("ERROR:", StringComparison.Ordinal) Then
                    errmess = "失敗(最終申込: " & strMessage.Substring(6) & ")"
                    result = -1
                    GoTo rtn
                End If

                If timeGetTime() - finalStart > finalTimeout Then
                    ' IPO申込完了を観測できず、申込済みかは不明。受付照会で確認を促す。
                    errmess = "Timeout(最終申込結果不明。注文照会で受付状況をご確認ください)"
                    result = 0
                    GoTo rtn

                Else
                    Await Task.Delay(200)
                End If

            Loop

' Only exits that jump here with GoTo are logged with the page title, URL and error text; Exit Try
' paths and exceptions skip this block.
rtn:
            '' 中断時の画面状況を記録する
            Dim pageTitle As String = JsonConvert.DeserializeObject(Of String)(Await view2.CoreWebView2.ExecuteScriptAsync("document.title;"))
            Dim pageError As String = JsonConvert.DeserializeObject(Of String)(Await view2.CoreWebView2.ExecuteScriptAsync(
            "Array.from(document.querySelectorAll('[role=alert], .error, .error-message, .text-sell')).map(e => e.innerText).filter(Boolean).join(' | ').slice(0,300);"))
            ' The URL is cut to scheme, host and path so query strings are not written to the log;
            ' a source that cannot be parsed is logged as a fixed placeholder.
            Dim pageUrl As String = view2.CoreWebView2.Source
            Try
                pageUrl = New Uri(pageUrl).GetLeftPart(UriPartial.Path)
            Catch
                pageUrl = "(URL取得不可)"
            End Try
            DebugPrint("SBI IPO中断: title=" & pageTitle & ", url=" & pageUrl & ", reason=" & errmess & ", pageError=" & pageError, "Log.txt")

        Catch ex As Exception


            ' Any exception from the browser calls, conversions or login sets ReturnCd 8 and
            ' result -2, with the exception message in errmess.
            DebugPrint("ClassSBIPCE::OrderIPOPOT R:016", "Log.txt")
            ReturnCd = 8
            errmess = "システムエラー(" & ex.Message & ")"
            result = -2
        End Try

        ' FinishSW is set after the Try block on every path that leaves it, including the
        ' exception branch.
        FinishSW = 1


    End Function

End Class
