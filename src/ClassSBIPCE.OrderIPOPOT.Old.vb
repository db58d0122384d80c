' Places an IPO book-building application by driving a WebView2 page on the broker's site, all
' inside one async method of a partial class. The method checks whether the embedded page is
' already logged in to the expected account, and calls LoginT if it is not. It then opens the
' IPO/PO section, passes the consent screen if needed, finds the issue by its code, fills in
' quantity, price, point use and trading password, and submits to the confirmation screen. After
' each page step, EdgeComplete sets ReturnCd, and that value decides whether to go on or jump to
' the shared exit. The outcome goes out only through the shared fields result, mess and errmess.
Option Compare Text
Option Explicit On

Imports Accessibility
Imports System.Windows.Forms

Partial Public Class ClassSBIPCE
    Inherits ClassBase
    Implements IClassSbiE

    ''' <summary>
    ''' The parameters have no declared types, so each takes whatever the caller passes and is
    ''' compared late-bound. a株数 is overwritten when a share count has to be derived from a金額.
    ''' result is 1 for success, -1 for a page-level failure, 0 for most timeouts from the consent
    ''' screen onward, and -2 for login failures and exceptions.
    ''' </summary>
    Public Async Function OrderIPOPOT(ByVal a区分, aCode, a株数, avalue, aIPOPoint, a金額, a口座type) As Task

        '初期処理レスポンスパターン 1,231,232
        Dim check As Integer
        Dim Contents As String
        ' Only mess is reset here. errmess and result are set only on the paths that reach them.
        mess = ""


        Try
            DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000", "Log.txt")
            ':初期処理レスポンスパターン 1,231
            'ユーザーID設定はWeb-DBユーザがクリックしたらではなく
            'セルにセットされたタイミングで実行
            'Web-DBユーザのオプション次第で呼び出しが決まる
            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) = True Then
                ' InitializeAsync runs only when AssignForm reports True. Otherwise the existing
                ' browser setup is reused as it stands.
                Await InitializeAsync()
            End If


            ' check acts as a flag: 1 means the current page can be reused without logging in, and
            ' 0 forces the LoginT path further down.
            check = 0
            If Form.Visible = True Then
                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-01", "Log.txt")
                Dim retHtml As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim retUrl As String = view2.CoreWebView2.Source

                ' The session counts as reusable only if all three hold: the page is not showing
                ' the login prompt, the URL is on the broker's domain, and the last account used
                ' is not different from this one.
                If InStr(retHtml, "お客様サイトへログイン", CompareMethod.Text) = 0 And
                    InStr(retUrl, "sbisec.co.jp", CompareMethod.Text) > 0 And
                    Not IsLastSbiProcessLoginAccountDifferent() Then
                    check = 1
                End If
            End If

            If check = 1 Then
                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-02", "Log.txt")
                Contents = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")
                ' All three home-page markers must be present to skip navigation. If any is
                ' missing, the global home link is clicked and the body text is read again so the
                ' next test sees the new page.
                If Not (InStr(Contents, "ログイン履歴", CompareMethod.Text) <> 0 And
                   InStr(Contents, "保有資産評価", CompareMethod.Text) <> 0 And
                   InStr(Contents, "重要なお知らせ", CompareMethod.Text) <> 0) Then
                    '管理更新ページ
                    Await view2.ExecuteScriptAsync("document.querySelector('#home-global-nav')?.click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                    Contents = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")
                End If

                ' The domestic-stock menu is opened only when its label appears on the current
                ' page.
                If InStr(Contents, "国内株式", CompareMethod.Text) <> 0 Then
                    'ポートフォリオページ
                    Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav')?.click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                End If

                'ログイン画面で文字列確認
                Contents = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                ' This final text check decides between keeping the session and logging in again.
                ' A page without the domestic-stock label is treated as logged out.
                If InStr(Contents, "国内株式", CompareMethod.Text) = 0 Then
                    check = 0
                Else
                    check = 1
                End If
            End If

            If check = 0 Then
                '初期処理レスポンスパターン 232
                DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-03", "Log.txt")
                ' LoginT reports through ReturnCd. On 8 its own errmess is copied into mess, so
                ' the caller sees the login error text.
                Await LoginT()
                If ReturnCd = 8 Then
                    mess = errmess
                    result = -2
                    GoTo Fin
                End If
                If ReturnCd = 9 Then
                    mess = "失敗(IE TimeOut)"
                    result = -2
                    GoTo Fin
                End If

                '初期処理レスポンスパターン 0
                Await Sleep(m_option_sleep)

                'ログイン時ポートフォリオを開くため注文番号選択非表示でも国内株式ホーム表示
                Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav')?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If


            DebugPrint("ClassSBIPCE::OrderIPOPOT R:004", "Log.txt")
            '初期処理レスポンスパターン 1,0,231,232
            ''8リックス==画面操作不可でエラー 9リックス==指定画面なし時間切れでerror 1リックス==OK
            Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelectorAll('a.slc-nav-link').forEach(a=>{if(a.textContent.trim()==='IPO・PO')a.click();});")

            ' Before going on, this wait has to confirm that the IPO/PO navigation loaded.
            ' ReturnCd 8 and 9 both end the order with result -1.
            Await EdgeComplete(確認文, 0, 0)

            If ReturnCd = 8 Then
                ' "5　ＩＰＯ・ＰＯ購入意思表示画面表示不可"
                DebugPrint("ClassSBIPCE::OrderIPOPOT 新規上場株式ブックビルディング timeout", "Log.txt")
                errmess = "失敗(新規上場株式ブックビルディング timeout)"
                result = -1
                GoTo ErrExit
            End If

            If ReturnCd = 9 Then
                ' "6　ＩＰＯ・ＰＯ購入意思表示画面未対応"
                DebugPrint("ClassSBIPCE::OrderIPOPOT 新規上場株式ブックビルディング 見つからず", "Log.txt")
                errmess = "失敗(新規上場株式ブックビルディング 見つからず)"
                result = -1
                GoTo ErrExit
            End If


            Await Sleep(m_option_sleep)
            DebugPrint("ClassSBIPCE::OrderIPOPOT R:005", "Log.txt")
            '初期処理レスポンスパターン 1
            Await QueryClick("document.querySelector('#main > div:nth-child(13) > div > a')", 20000)
            ' Waiting for the "承諾済み" text tells whether consent was already given. ReturnCd 1
            ' jumps straight to the issue list at label1, skipping the consent steps.
            Await EdgeComplete("承諾済み", 0, 0)
            If ReturnCd = 1 Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:006", "Log.txt")
                GoTo label1
            ElseIf ReturnCd = 8 Then
                Dim retContent As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(retContent, ">承諾画面\u003C", CompareMethod.Text) <= 0 Then
                    DebugPrint("ClassSBIPCE::OrderIPOPOT R:007", "Log.txt")
                    errmess = "失敗(新規上場株式ブックビルディング / 購入意思表示)"
                    result = -1
                    GoTo ErrExit
                End If
            ElseIf ReturnCd = 9 Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:009", "Log.txt")
                errmess = "TimeOut(新規上場株式ブックビルディング / 購入意思表示画面表示)"
                result = -1
                GoTo ErrExit
            End If

            '
            '注文承諾
            '
            Await Anchor_click_byText("承諾画面")

            ' This waits for the approval input to appear after the consent link is clicked. Here
            ' a timeout gives result 0, while a failure to display gives -1.
            Await EdgeComplete("name=approval", 0, 0)
            Await Sleep(m_option_sleep)
            DebugPrint("ClassSBIPCE::OrderIPOPOT R:010", "Log.txt")
            If ReturnCd = 8 Then
                '承諾画面表示不可
                errmess = "失敗(承諾画面表示)"
                result = -1
                GoTo ErrExit
            End If
            If ReturnCd = 9 Then
                '承諾画面表示不可
                errmess = "TimeOut(承諾画面表示)"
                result = 0
                GoTo ErrExit
            End If

            DebugPrint("ClassSBIPCE::OrderIPOPOT R:011", "Log.txt")
            '初期処理レスポンスパターンなし
            Await Input_click_byName("approval")
            ' Two waits run in a row. ReturnCd is read after the sleep, so the checks below see
            ' the result of the FOOTER02 wait.
            Await EdgeComplete("新規上場株式ブックビルディング / 購入意思表示", 0, 0)
            Await EdgeComplete("FOOTER02", 0, 0)
            Await Sleep(m_option_sleep)

            '承諾ボタンクリック後確認
            If ReturnCd = 8 Then
                '承諾処理NG
                errmess = "失敗(承諾処理)"
                result = -1
                GoTo ErrExit
            End If
            If ReturnCd = 9 Then
                '承諾処理NG
                errmess = "TimeOut(承諾処理)"
                result = 0
                GoTo ErrExit
            End If
' Both the already-consented path and the path that just gave consent continue here, with the
' issue list on screen.
label1:
            '
            '発行情報のIPOPoint欄を読み行番号を特定
            '
            DebugPrint("ClassSBIPCE::OrderIPOPOT R:012", "Log.txt")
            '初期処理レスポンスパターンなし
            Contents = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
            ' The issue is located by its code in full-width parentheses. The search then moves
            ' forward to the first "発行価格" after it, and txt keeps everything from there on for the
            ' price extraction.
            Dim k As Integer = InStr(Contents, "（" & aCode & "）")
            k = InStr(k, Contents, "発行価格", CompareMethod.Text)
            txt = Mid(Contents, k)

            Dim PremiumPrice As String
            ' Two tilde characters, a wave dash and a full-width tilde, are tested because a price
            ' range may use either. The chosen marker and 円 go to cutoff, and commas are removed
            ' so PremiumPrice can be used as a divisor in the share calculation.
            If InStr(txt, "〜", CompareMethod.Text) > 0 Then
                PremiumPrice = Replace(cutoff(txt, "〜", "円", 1, 0, 0), ",", "", 1, -1, CompareMethod.Text)
            ElseIf InStr(txt, "～", CompareMethod.Text) > 0 Then
                PremiumPrice = Replace(cutoff(txt, "～", "円", 1, 0, 0), ",", "", 1, -1, CompareMethod.Text)
            Else
                PremiumPrice = Replace(cutoff(txt, "", "円", 1, 0, 0), ",", "", 1, -1, CompareMethod.Text)
            End If

            ' js is a reused builder, so setting its length to 0 clears the previous script.
            js.Length = 0
            js.AppendLine("sw=-1;")
            js.AppendLine("for (let i = 0; i < document.links.length; i++)")
            js.AppendLine("{")
            js.AppendLine("    str = document.links[i].outerHTML;")
            ' The loop clicks the first link whose HTML contains both "cd=<code>" and "申込". The
            ' script's value is that link's index, or -1 if no link matches.
            js.AppendLine("    if(str.includes('cd=" & aCode & "') && str.includes('申込')) {")
            js.AppendLine("sw=i;")
            js.AppendLine("      document.links[i].click();")
            js.AppendLine("      break;")
            js.AppendLine("  }")
            js.AppendLine("}")
            js.AppendLine("sw;")
            ' The script result comes back as text and is converted into the Integer check. A
            ' value of -1 means no application link exists for this code, which the error message
            ' treats as either not listed or already applied.
            check = Await view2.ExecuteScriptAsync(js.ToString())
            If check = -1 Then
                errmess = "失敗(該当銘柄なし/既に申込済)"
                result = -1
                GoTo ErrExit
            End If

            Await view2.ExecuteScriptAsync("document.getElementsByName('links(" & check & ").click';")

            DebugPrint("ClassSBIPCE::OrderIPOPOT R:013", "Log.txt")
            '初期処理レスポンスパターンなし
            Await EdgeComplete("name=suryo", 0, 0)
            Await Sleep(m_option_sleep)
            If ReturnCd = 8 Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:014", "Log.txt")
                txt = Await view2.ExecuteScriptAsync("document.body.innerText;")
                If InStr(txt, "同じリクエストが複数回行われた可能性がございます", CompareMethod.Text) <> 0 Then
                    '同リクエスト複数回対策
                    errmess = "失敗(同リクエスト複数回判定。このセルを空欄にしてから再度お試しください)"
                Else
                    errmess = "失敗(注文画面表示)"
                End If
                result = -1
                GoTo ErrExit
            End If
            If ReturnCd = 9 Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:015", "Log.txt")
                errmess = "TimeOut(注文画面表示)"
                result = 0
                GoTo ErrExit
            End If

            '
            'ジュニアNISA
            If a口座type = "ジュニアNISA" Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:016", "Log.txt")
                Await ClickByText("div", "ジュニアNISA口座", 0)
            ElseIf a口座type = "総合口座" Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:016-1", "Log.txt")
                Await ClickByText("div", "総合口座", 0)
            End If


            '
            '入力フォーム入力
            '
            Dim 売買単位 As String = ""

            ' The share count is derived only when no share count is given and an amount is. The
            ' trading unit is read as the number before 株, or otherwise before 口.
            If a株数 = 0 And a金額 > 0 Then
                Contents = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                Dim joutai1 As Object = cutoff(Contents, "売買単位/", "株", 1, 0, 0)
                Dim joutai2 As Object = cutoff(Contents, "売買単位/", "口", 1, 0, 0)
                If IsNumeric(joutai1) = True Then
                    売買単位 = joutai1
                ElseIf IsNumeric(joutai2) = True Then
                    売買単位 = joutai2
                End If
                ' The amount is divided by the price and then by the unit, truncated, and
                ' multiplied back by the unit. For example, 500000 yen at 1500 yen with a
                ' 100-share unit gives 333.3 / 100 = 3.33, which truncates to 3, so the order is
                ' for 300 shares.
                a株数 = Math.Truncate((CInt(a金額) / PremiumPrice) / CInt(売買単位)) * CInt(売買単位)
            End If
            Await view2.ExecuteScriptAsync("document.getElementsByName('suryo')[0].value='" & a株数 & "';")

            '株価入力
            If avalue = 0 Then 'キーが数字なら金額指定←成行が0、それ以外が価格、その株価の金額（仮条件の金額は不可）
                'TopダイアログのIPO申込のIPOPoint欄をクリック'
                Await view2.ExecuteScriptAsync("document.getElementsByName('kakaku_kbn')[0].checked = true;")
            Else
                ' A non-zero avalue selects the second price-type option. The price then goes into
                ' a text input named kakaku if one exists, or else into a select with the same
                ' name.
                Await view2.ExecuteScriptAsync("document.getElementsByName('kakaku_kbn')[1].checked = true;")
                'キーが文字列なら仮条件、配列番号でコンボボックス選択← これは失敗
                Dim rContents As String = Await view2.ExecuteScriptAsync("document.querySelectorAll('input[name=""kakaku""]').length;")
                'ラジオボタン
                If rContents > 0 Then      'ラジオボタン数
                    Await view2.ExecuteScriptAsync("document.getElementsByName('kakaku')[0].value='" & CStr(avalue) & "';")
                Else
                    '金額指定←添付の画像の②、③
                    rContents = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""kakaku""]').length;")
                    If rContents > 0 Then
                        Dim j As Integer
                        Dim optionCount As Integer
                        ' The option count is read once. Each option value arrives JSON-quoted, so
                        ' the quotes are stripped before CDbl, and the numeric value is compared
                        ' with avalue.
                        optionCount = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""kakaku""]>option').length;")  '金額指定の選択肢の数
                        For j = 1 To optionCount
                            txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""kakaku""]>option:nth-child(" & j & ")').value;")
                            If avalue = CDbl(Replace(txt, """", "", 1, -1, CompareMethod.Text)) Then
                                Await view2.ExecuteScriptAsync("e=document.querySelector('select[name=""kakaku""]>option:nth-child(" & j & ")').selected=true;")
                                Exit For
                            End If
                        Next
                        ' When no option matches, the For loop leaves j at optionCount + 1. That
                        ' is how this test detects that the price is not offered.
                        If j > optionCount Then       '数値と一致する金額指定なし
                            errmess = "失敗(指定できない株価です)"
                            result = -1
                            GoTo ErrExit
                        End If
                    End If
                End If
            End If

            '抽選ポイント指定は、軽担架をどうするかが不明
            If aIPOPoint = 0 Then
                Await view2.ExecuteScriptAsync("document.getElementsByName('useKbn')[0].checked = true;")
            ElseIf aIPOPoint > 0 Then
                Await view2.ExecuteScriptAsync("document.getElementsByName('useKbn')[1].checked = true;")
                Await view2.ExecuteScriptAsync("document.getElementsByName('usePoint')[0].value='" & CStr(aIPOPoint) & "';")
            ElseIf aIPOPoint = -1 Then  'ポイント全額
                Await view2.ExecuteScriptAsync("document.getElementsByName('useKbn')[1].checked = true;")
                txt = Await view2.ExecuteScriptAsync("document.getElementById('ipoText').parentElement.innerText;")
                ' The balance is taken between "現在" and "p", then spaces are removed and the
                ' result is passed through trimz before it goes into usePoint.
                txt = Replace(cutoff(txt, "現在", "p", 1, 0, 0), " ", "")
                txt = trimz(txt)
                Await view2.ExecuteScriptAsync("document.getElementsByName('usePoint')[0].value='" & txt & "';")
            End If

            ' 取引パスワード入力
            Await view2.ExecuteScriptAsync("document.getElementsByName('tr_pass')[0].value='" & m_pin & "';")

            '入力フォームの申込確認画面へボタンクリック
            Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('input[type=""submit""][value=""申込確認画面へ""]').click();")
            ' The empty wait text is followed by a ReturnCd check. A result of 8 is treated as the
            ' form being rejected, and the red error message is then read from the page.
            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)

            DebugPrint("ClassSBIPCE::OrderIPOPOT R:017", "Log.txt")

            ''2つ目のErrorメッセージをチェック　'不一致エラーを取得できない
            If ReturnCd = 8 Then
                DebugPrint("ClassSBIPCE::OrderIPOPOT R:018", "Log.txt")
                txt = Await view2.ExecuteScriptAsync("document.getElementsByClassName('fl01 fRed01 bold')[0].innerText;")
                ' The string "null" is compared because the script returns JSON, and that text is
                ' what comes back when no error element value is obtained. In that case a generic
                ' confirmation-screen failure is reported.
                If txt <> "null" Then
                    '暗証番号不一致
                    If InStr(txt, "取引パスワードが間違っています", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(取引パスワード不正)"
                        '申込株数不足
                    ElseIf InStr(txt, "申込株数が最低売買単位に達していません", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(申込株数不足)"
                        '100株単位の制約
                    ElseIf InStr(txt, "申込株数の売買単位が誤っております", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(売買単位不正)"
                        '申込株数の入力未修正系
                    ElseIf InStr(txt, "申込株数を正しく入力して下さい", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(申込株数不正)"
                        '申込価格が仮条件内
                    ElseIf InStr(txt, "価格が仮条件の範囲外です", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(価格が仮条件の範囲外)"
                        '申込価格の刻み値
                    ElseIf InStr(txt, "価格の刻み値が誤っております", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(価格の刻み値不正)"
                        'IPOPポイント不足
                    ElseIf InStr(txt, "IPOチャレンジポイントが現在のポイント数を越えています", CompareMethod.Text) <> 0 Then
                        errmess = "失敗(チャレンジポイント不足)"
                    Else
                        ' Error messages not in the known list are passed through verbatim inside
                        ' the failure text, so new site messages still reach the user.
                        errmess = "失敗(" & txt & ")"
                    End If
                Else
                    errmess = "失敗(注文確認画面表示)"
                End If
                result = -1
                GoTo ErrExit
            Else
                If ReturnCd = 9 Then
                    errmess = "Timeout(注文確認画面表示)"
                    result = 0
                    GoTo ErrExit
                Else
                    ''1つ目のErrorメッセージをチェック
                    '' m_option_Testmode　Trueならば、この先の注文確定処理は行わない
                    If m_option_Testmode = False Then
                        '
                        'ここで買い付け注文を行い、'注文確定
                        '
                        '注文発注ボタンクリック
                        DebugPrint("ClassSBIPCE::OrderIPOPOT R:019", "Log.txt")

                        ' When test mode is off, clicking order_btn is the only step that actually
                        ' submits the application. Success is recognised only by the acceptance
                        ' sentence appearing on the page.
                        Await Input_click_byName("order_btn")
                        Await EdgeComplete("ブックビルディングのお申し込みを受付いたしました", 0, 0)
                        Await Sleep(m_option_sleep)
                        '買付発注ボタンを押下してからの遷移確認
                        If ReturnCd = 1 Then
                            DebugPrint("ClassSBIPCE::OrderIPOPOT R:020", "Log.txt")
                            mess = "成功"
                            result = 1
                            GoTo Fin
                        ElseIf ReturnCd = 8 Then
                            errmess = "失敗(注文受付)"
                            result = -1
                            GoTo Fin
                        ElseIf ReturnCd = 9 Then
                            errmess = "Timeout(注文発注)"
                            result = 0
                            GoTo Fin
                        Else
                            ' A ReturnCd other than 1, 8 or 9 leaves result and both messages
                            ' unchanged.
                            GoTo Fin
                        End If
                    Else
                        'デバック用出力
                        DebugPrint("ClassSBIPCE::OrderIPOPOT R:021", "Log.txt")
                        ' Test mode stops at the confirmation screen, yet it still reports result
                        ' 1, with a message that marks it as a test.
                        mess = "テスト成功"
                        result = 1
                        GoTo Fin
                    End If
                End If
            End If

        Catch ex As Exception
            DebugPrint("ClassSBIPCE::OrderIPOPOT R:016", "Log.txt")
            ' Any exception is mapped to ReturnCd 8 and result -2, with the exception text placed
            ' in errmess.
            ReturnCd = 8
            errmess = "システムエラー(" & ex.Message & ")"
            result = -2
            GoTo Fin
        End Try


' ErrExit and Fin mark the same point. Every path, whether failure, timeout, success or exception,
' ends by setting FinishSW.
ErrExit:
Fin:

        ' FinishSW is set to 1 on every exit path, so whatever waits on this method can tell that
        ' it has finished, whatever the outcome.
        FinishSW = 1

    End Function

End Class
