' Places an IPO/PO lottery application on the broker's web site by driving a WebView2 browser
' through its pages. It reuses or establishes a login, opens the application list, clicks the row
' whose code matches aCode, acknowledges any notice and prospectus pages, chooses the price option
' and submits, then either stops in test mode or enters the transaction password and confirms.
' Each step runs a script in the page followed by EdgeComplete and a Sleep of m_option_sleep, so
' pages are read only after they settle. The outcome goes into shared fields: mess or errmess for
' text, result as 1, 0 or -2, and FinishSW set to 1 at the common exit. Option Compare Text makes
' the title comparisons and InStr searches text-based.
Option Compare Text

Imports Newtonsoft
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class ClassMizuhoE
    Inherits ClassBase
    Implements IClassMizuhoE

    ''' <summary>
    ''' Every path, including the Catch, ends at goout, so FinishSW is set to 1 however the order
    ''' ends.
    ''' </summary>
    Async Function OrderIPOPOT(a区分, aCode, a株数, avalue, aIPOPoint) As Task
        DebugPrint("ClassMizuhoE::OrderIPOPOT R:000", "Log.txt")
        mess = ""
        errmess = ""
        Dim i As Integer
        Dim aLogin As Integer
        Dim s As Object
        Dim aWork As String
        Try

            ' InitializeAsync runs only when AssignForm returns True; a False result jumps
            ' straight to the login check.
            If AssignForm("みずほ", m_userid, m_pass, m_meigi, Me) = False Then GoTo Label1
            Await InitializeAsync()

Label1:
            aLogin = 0
            ' A session is presumed live only when the form is shown, the page title is not the
            ' login page and the address lies under the site's web path; the checks below then
            ' confirm this guess.
            If Form.Visible Then
                If view2.CoreWebView2.DocumentTitle <> "ログイン｜みずほ証券ネット倶楽部" And InStr(view2.CoreWebView2.Source, "https://mnc.mizuho-sc.com/web") > 0 Then
                    aLogin = 1
                End If
            End If


            '既にログイン済みだった場合
            If aLogin = 1 Then
                ' Going to the home page and looking for the last-login-time text confirms the
                ' session is still valid; if the text is absent, aLogin falls back to 0 and a
                ' fresh LoginT runs.
                Await DispatchByText("a", "ホーム", 1)
                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)
                If InStr(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;"), "前回ログイン日時") = 0 Then
                    aLogin = 0
                End If
            End If

            If aLogin = 0 Then
                Await LoginT()
                ' ReturnCd 8 or -1 means the login failed and 9 means it timed out; each stops the order.
                If ReturnCd = 8 Or ReturnCd = -1 Then
                    errmess = "失敗(ログインエラー)"
                    result = 0
                    GoTo goout
                End If
                '-- Nov2025 For WebView2
                If ReturnCd = 9 Then
                    errmess = "失敗(IE TimeOut)"
                    result = 0
                    GoTo goout
                End If
                Await Sleep(m_option_sleep)
            End If

            '発注処理
            DebugPrint("ClassMizuhoE::OrderIPOPOT R:001", "Log.txt")
            Await DispatchByText("a", "申込・取消・抽選結果照会", 1)
            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)

            ' The script finds the h2 with the list heading and walks its following siblings to
            ' the first table, either nested or the sibling itself. It then scans the rows that
            ' carry a .txt-code span and, for the row whose trimmed code equals aCode, clicks its
            ' a.btn-secondary link. It returns CLICKED, TABLE_NOT_FOUND, CODE_NOT_FOUND or
            ' BUTTON_NOT_FOUND, and aCode is embedded as a single-quoted literal.
            Dim js As String = "
    const aCode = '" & aCode & "';

    (function() {

        function trim(t){ return t.replace(/^\s+|\s+$/g, ''); }

        // h2 の中で「抽選申込可能銘柄一覧」を特定
        let headers = document.querySelectorAll('h2.ttl-lvl-2');
        let targetTable = null;

        for (let h of headers) {
            if (trim(h.textContent) === '抽選申込可能銘柄一覧') {

                // 直後要素から table を探す
                let next = h.nextElementSibling;
                while (next) {
                    let tbl = next.querySelector?.('table');
                    if (tbl) {
                        targetTable = tbl;
                        break;
                    }
                    if (next.tagName === 'TABLE') {
                        targetTable = next;
                        break;
                    }
                    next = next.nextElementSibling;
                }
                break;
            }
        }

        if (!targetTable) {
            return 'TABLE_NOT_FOUND';
        }

        // tbody 内の tr は上下2行セット。上段 tr にだけ txt-code がある
        let rows = targetTable.querySelectorAll('tbody.list > tr');

        for (let i = 0; i < rows.length; i++) {
            const tr = rows[i];

            // 上段 tr のみに .txt-code がある
            const codeSpan = tr.querySelector('.txt-code');
            if (!codeSpan) continue;

            if (trim(codeSpan.textContent) === aCode) {

                // 上段 tr 内の抽選申込ボタン
                const btn = tr.querySelector('a.btn-secondary');

                if (btn) {
                    btn.click();
                    return 'CLICKED';
                }

                return 'BUTTON_NOT_FOUND';
            }
        }

        return 'CODE_NOT_FOUND';
    })();
    "

            aWork = Await view2.ExecuteScriptAsync(js)
            ' The script result arrives JSON-encoded, e.g. "CLICKED" with its quotes, so the
            ' quotes are stripped before the comparison.
            aWork = aWork.Replace("""", "")
            ' Any other status, such as CODE_NOT_FOUND when the code is not listed, is placed
            ' inside the error text so the cause stays visible.
            If aWork <> "CLICKED" Then
                DebugPrint("ClassMizuhoE::OrderIPOPOT R:001-2", "Log.txt")
                '見つからないか、ボタンが非活性ならエラーとする
                errmess = "失敗(注文申込NG。既に申し込み中の可能性があります(" & aWork & ")" '２発目以降入らないはず
                result = 0
                GoTo goout
            End If
            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)

            ' The notice page appears only on some runs; when it does, its document link is
            ' clicked first and then the proceed button in div.row, each followed by EdgeComplete
            ' and a sleep.
            If view2.CoreWebView2.DocumentTitle = "IPO/PO 申込・取消・抽選結果照会 取引注意事項・契約締結前交付書面 | みずほ証券ネット倶楽部" Then

                s = "e=document.querySelector('#rmfTrdStkIpoDofNoticeWebDto > table > tbody > tr > td > p > a');"

                Await view2.ExecuteScriptAsync(s + "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                '次のページへ
                Await EdgeComplete("contentinfo", 0, 0)
                Await Sleep(m_option_sleep)

                s = "e=document.querySelector('#rmfTrdStkIpoDofNoticeWebDto > div.row > div > button');"
                Await view2.ExecuteScriptAsync(s + "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("contentinfo", 0, 0)
                Await Sleep(m_option_sleep)
                DebugPrint("ClassMizuhoE:: OrderIPOPOT R:003", "Log.txt")
            End If

            'ここ目論見書検査用----------------------------------
            If view2.CoreWebView2.DocumentTitle = "IPO/PO 申込・取消・抽選結果照会 IPO/PO目論見書 | みずほ証券ネット倶楽部" Then

                s = "document.querySelector('table.grid-24').childNodes.length"
                Await view2.ExecuteScriptAsync(s)

                ' Clicks the document links in the 9th through 19th child tables of the agreement
                ' form, eleven in all, pausing at least 1000 ms after each even when
                ' m_option_sleep is shorter, before the agreement button is pressed.
                For i = 0 To 10
                    s = "e=document.querySelector('#rmfTrdStkIpoPspAgreemWebDto > table:nth-child(" & 9 + i & ") > tbody > tr > td > p > a');"
                    Await view2.ExecuteScriptAsync(s + "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    If m_option_sleep < 1000 Then
                        Await Sleep(1000)
                    Else
                        Await Sleep(m_option_sleep)
                    End If

                Next

                s = "e=document.querySelector('#rmfTrdStkIpoPspAgreemWebDto > div.row > div > button');"
                Await view2.ExecuteScriptAsync(s + "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("contentinfo", 0, 0)
                Await Sleep(m_option_sleep)
            End If

            ' An avalue of 0 selects #radio01-02 and leaves the number field alone; any other
            ' value selects #radio01-01 and writes avalue into #number02 as text, e.g. 1500
            ' becomes '1500'.
            If avalue = 0 Then
                Await view2.ExecuteScriptAsync("document.querySelector('#radio01-02').click();")
            Else
                Await view2.ExecuteScriptAsync("document.querySelector('#radio01-01').click();")
                Await Sleep(m_option_sleep)
                Await view2.ExecuteScriptAsync("document.querySelector('#number02').value='" & avalue & "';")
                Await Sleep(m_option_sleep)
            End If


            '注意喚起文書ページ
            Await view2.ExecuteScriptAsync("document.querySelector('#checkbox-1').click();")
            Await view2.ExecuteScriptAsync("e=document.querySelector('.btn-proceed');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete("contentinfo", 0, 0)
            Await Sleep(m_option_sleep)
            ' The resulting body is searched for the site's validation messages in a fixed order,
            ' and the first match sets errmess and ends with result 0.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            html = ConvHTML(html)

            '株数だけがNGだった場合
            If InStr(html, "申込上限株数をこえております") > 0 Then
                errmess = "失敗(申込株数超過)"
                result = 0
                GoTo goout
            End If
            If InStr(html, "申込下限株数を下回っております") > 0 Then
                errmess = "失敗(申込株数不足)"
                result = 0
                GoTo goout
            End If
            If InStr(html, "申込価格は、仮条件の範囲外です") > 0 Then
                DebugPrint("ClassMizuhoE::OrderIPOPOT R:007-1", "Log.txt")
                errmess = "失敗(申込価格が範囲外)"
                result = 0
                GoTo goout
            End If

            If InStr(html, "お預かり金またはＭＲＦの残高が不足しています。") > 0 Then
                DebugPrint("ClassMizuhoE::OrderIPOPOT R:007-2", "Log.txt")
                errmess = "失敗(残高不足)"
                result = 0
                GoTo goout
            End If

            If InStr(html, "半角数字（カンマ不要）でご入力ください") > 0 Then
                DebugPrint("ClassMizuhoE::OrderIPOPOT R:007-3", "Log.txt")
                errmess = "失敗(株数が入っていないor株数が全角)"
                result = 0
                GoTo goout
            End If

            ' Any other failure leaves the page without the confirmation title; the first
            ' .error01List01 span text is then reported as the reason.
            If view2.CoreWebView2.DocumentTitle <> "IPO/PO 申込・取消・抽選結果照会 IPO/PO抽選申込 -確認- | みずほ証券ネット倶楽部" Then


                txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('.error01List01 span');e.innerText;")
                DebugPrint("ClassMizuhoE::OrderIPOPOT R:007-4", "Log.txt")
                errmess = "失敗(" & txt & ")" '２発目以降入らないはず
                result = 0
                GoTo goout

            End If

            DebugPrint("ClassMizuhoE::OrderIPOPOT R:008", "Log.txt")
            ' Test mode stops at the confirmation page, so the password is never entered and
            ' nothing is submitted, yet result is still 1.
            If m_option_Testmode Then
                GoTo Label_Test
            End If

            'パスワード入力
            Await view2.ExecuteScriptAsync("document.querySelector('#passwd').value=" & JsonConvert.SerializeObject(m_pin) & ";")
            ' The purpose radio group is present only on some orders; ExecuteScriptAsync returns
            ' its length as a JSON number, which CInt converts, and when the group is present its
            ' first option is chosen.
            If CInt(Await view2.ExecuteScriptAsync("document.getElementsByName('tousinMokutekiRadio').length;")) > 0 Then
                '申込目的一番上
                Await view2.ExecuteScriptAsync("var e=document.getElementsByName('tousinMokutekiRadio')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            End If

            Await view2.ExecuteScriptAsync("e=document.querySelector('.btn-proceed');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete("contentinfo", 0, 0)
            Await Sleep(m_option_sleep)
            DebugPrint("ClassMizuhoE::OrderIPOPOT R:009", "Log.txt")
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            html = ConvHTML(html)

            'パスワード空白だった場合
            If InStr(html, "取引パスワードを入力してください") > 0 Then
                errmess = "失敗(パスワード)"
                result = 0
                GoTo goout
            End If
            'パスワードまちがってたら
            If InStr(html, "取引パスワードに誤りがあります") > 0 Then
                errmess = "失敗(パスワードNG)"
                ' A wrong password gets result -2 rather than 0, which sets it apart from the
                ' other failures.
                result = -2
                GoTo goout
            End If

            ' Success is judged by the acceptance message in a fresh copy of the body HTML;
            ' without that message, the first error span text, with its JSON quotes removed,
            ' becomes the reason.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(html, "以下の抽選申込を受け付けました") = 0 Then
                txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('.error01List01 span');e.innerText;")
                txt = Replace(txt, """", "")
                errmess = "失敗(" & txt & ")" '２発目以降入らないはず
                result = 0
                GoTo goout
            Else
                '成功
                DebugPrint("ClassMizuhoE::OrderIPOPOT R:010", "Log.txt")
                mess = "成功"
                result = 1
                GoTo goout
            End If

Label_Test:
            DebugPrint("ClassMizuhoE::OrderIPOPOT R:011", "Log.txt")
            mess = "テスト成功"
            result = 1


        Catch ex As Exception
            ' Any exception ends in result 0 with ReturnCd set to 8, and the message goes into
            ' mess rather than errmess; control then falls through to goout.
            DebugPrint("ClassMizuhoE::OrderIPOPOT R:013", "Log.txt")
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
            result = 0
        End Try

goout:
        ' FinishSW is set on every route that reaches here, including test mode and the exception
        ' path.
        FinishSW = 1
        DebugPrint("ClassMizuhoE::OrderIPOPOT R:014", "Log.txt")
    End Function


End Class
