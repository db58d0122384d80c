' Drives an embedded WebView2 browser through an IPO book-building order for one stock code and
' reports the outcome through the shared result and mess fields. It first reuses an open session
' if the page is on the broker site, is not the login screen, and the my-page link leads to a page
' containing SearchWord; otherwise it calls LoginT. It then opens the IPO selection list, parses
' its table with GetTableCells, finds the row for the code, and follows that entry's link while
' bidding is open. On the form it fills quantity and price, opens every prospectus link, and moves
' to the confirmation page, whose text is checked for known rejection messages. Outside test mode
' it enters the password and submits; every path ends at Withend, which sets FinishSW.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Threading

Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2


    ''' <summary>
    ''' aCode is matched against list cells, a株数 is written into the quantity field, and avalue
    ''' chooses the price mode, where 0 takes the first price option and anything else takes the
    ''' second and fills the price. result ends as 1 on success or test success and -2 on any
    ''' failure, with mess holding the reason.
    ''' </summary>
    Public Async Function OrderIPOPOT(a区分, aCode, a株数, avalue) As Task

        Dim v As String
        Dim HTML_rec(,) As String
        Dim WK_BUF(,) As String
        Dim row As Integer
        Dim i As Integer, j As Integer
        Dim n As String
        Dim SW As Integer
        Dim URL As String
        Dim col, colmax As Integer
        Dim Final As Integer

        ' mess is cleared so the caller reads only this run's message.
        result = 1
        mess = ""

        Try

            '初期設定
            If AssignForm("三菱UFJ eスマート", m_userid, m_pass, m_meigi, Me) = True Then Await InitializeAsync()

            ' SW starts at 0, so a hidden form or a page that fails the checks below leads
            ' straight to LoginT.
            If Form.Visible Then
                DebugPrint("ClassKabucomE2::OrderIPOPOT R:001", "Log.txt")

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                URL = view2.CoreWebView2.Source
                ' Both tests must hold for SW to become 1: the login-screen text must be absent
                ' and the address must be on the broker's domain.
                If InStr(html, "お客様ログイン画面", CompareMethod.Text) = 0 And InStr(URL, ".kabu.co.jp/", CompareMethod.Text) > 0 Then
                    SW = 1
                End If
            End If

            If SW = 1 Then
                DebugPrint("ClassKabucomE2::OrderIPOPOT R:002", "Log.txt")
                ' An open session is confirmed by visiting the my-page link; if the result lacks
                ' SearchWord, the session is treated as stale and a login follows.
                Await DispatchByHTML("a", "*マイページ*", 1)
                Await EdgeComplete("footer", 0, 0)
                Await Sleep(m_option_sleep)
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('body');e.outerHTML;"))
                If InStr(html, "SearchWord", CompareMethod.Text) = 0 Then
                    SW = 0
                End If
            End If
            If SW = 0 Then
                DebugPrint("ClassKabucomE2::OrderIPOPOT R:003", "Log.txt")
                Await LoginT()
                ' LoginT's codes 8 and 9 both abort with result -2 and skip all remaining steps.
                If ReturnCd = 8 Then
                    result = -2
                    GoTo Withend
                ElseIf ReturnCd = 9 Then
                    result = -2
                    GoTo Withend
                End If
                Await Sleep(m_option_sleep)
            End If

            DebugPrint("ClassKabucomE2::OrderIPOPOT R:004", "Log.txt")
            Await ClickByText("a", "新規公開株（IPO）", 0)
            Await EdgeComplete("footer", 0, 0)
            Thread.Sleep(m_option_sleep)

            DebugPrint("ClassKabucomE2::OrderIPOPOT R:005", "Log.txt")
            Await ClickByText("a", "新規公開株銘柄選択", 0)
            Await EdgeComplete("footer", 0, 0)
            Thread.Sleep(m_option_sleep)

            ' Both buffers hold up to 1001 rows by 21 columns; GetTableCells fills them and sets
            ' row to the last row used.
            ReDim WK_BUF(1000, 20)
            ReDim HTML_rec(1000, 20)
            '対象レコードの抽出
            Dim tableHTML As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('table.table1');e.outerHTML;")
            v = ConvHTML(tableHTML)
            DebugPrint("ClassKabucomE2::OrderIPOPOT R:006", "Log.txt")
            Call GetTableCells(v, HTML_rec, WK_BUF, row)
            DebugPrint("ClassKabucomE2::OrderIPOPOT R:007", "Log.txt")
            '対象銘柄の検索
            For i = 3 To row
                If InStr(HTML_rec(i, 1), "（" & aCode & "/") > 0 Then Exit For
            Next
            If i > row Then
                mess = "失敗(失敗(指定銘柄の需要申告がありません。))"
                result = -2
                GoTo Withend
            End If

            DebugPrint("ClassKabucomE2::OrderIPOPOT R:008", "Log.txt")
            ' The bidding status is on the row after the name row. The next address is the current
            ' one with AIPOSelect.asp removed, leaving its directory, plus the relative link from
            ' WK_BUF(i + 1, 5).
            If HTML_rec(i + 1, 1) Like "*ブックビル受付中*" Then
                URL = Replace(view2.CoreWebView2.Source, "AIPOSelect.asp", "", 1, -1, CompareMethod.Text) & WK_BUF(i + 1, 5)
                view2.CoreWebView2.Navigate(URL)
                Await EdgeComplete("footer", 0, 0)
                Thread.Sleep(m_option_sleep)
            Else
                mess = "失敗(Iブックビル受付期間外)"
                result = -2
                GoTo Withend
            End If


            Await view2.ExecuteScriptAsync("document.getElementsByName('ShinkokuSuu')[0].value='" & a株数 & "';")

            ' Each radio button is clicked through a dispatched synthetic mouse event, so the
            ' page's own click handlers run as they would for a user.
            If avalue = 0 Then
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('KakakuShitei')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Else
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('KakakuShitei')[1];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await view2.ExecuteScriptAsync("document.getElementsByName('Kakaku')[0].value='" & avalue & "';")
            End If

            ' The script's result is coerced to Integer under Option Strict Off.
            ' ExecuteScriptAsync returns innerText JSON-encoded, so the quoted pattern matches
            ' only a cell whose whole text is the prospectus label, for example "\"目論見書\"".
            Final = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td').length;")
            For j = 0 To Final - 1
                n = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td')[" & j & "].innerText;")
                If InStr(n, """目論見書""") > 0 Then
                    Exit For
                End If
            Next
            ' If no prospectus cell exists, the code goes straight to confirmation.
            If j >= Final Then GoTo SKIP1


            Dim sb1 As New System.Text.StringBuilder()
            ' The links sit in the cell after the label, and the assignment's value, the link
            ' count, becomes the script result.
            sb1.AppendLine("td=document.getElementsByTagName('td')[" & j + 1 & "];")
            sb1.AppendLine("a=td.getElementsByTagName('a').length;")
            colmax = Await view2.ExecuteScriptAsync(sb1.ToString)
            For col = 0 To colmax - 1
                URL = Await view2.ExecuteScriptAsync("td=document.getElementsByTagName('td')[" & j + 1 & "];td.getElementsByTagName('a')[" & col & "].href;")
                Await view2.ExecuteScriptAsync("td=document.getElementsByTagName('td')[" & j + 1 & "];td.getElementsByTagName('a')[" & col & "].click();")
                Await EdgeComplete("", 0, 0)
                Thread.Sleep(m_option_sleep)
                ' Links that are not PDFs lead to a page with a compliance button that must be
                ' pressed; PDF links need no further step.
                If InStr(URL, ".pdf", CompareMethod.Text) = 0 Then
                    Await DispatchByText1("button", "遵守する", 1)
                    Await EdgeComplete("", 0, 0)
                    Thread.Sleep(m_option_sleep)
                End If
            Next
SKIP1:

            DebugPrint("ClassKabucomE2::OrderIPOPOT R:011", "Log.txt")
            Await view2.ExecuteScriptAsync("e=document.querySelector('input[alt=""確認画面へ""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete("footer", 0, 0)
            Thread.Sleep(m_option_sleep)
            n = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
            ' Each known rejection message on the confirmation page maps to its own failure text,
            ' and the first match wins.
            If InStr(n, "１銘柄につき２件以上の需要申告はお取扱できません", CompareMethod.Text) > 0 Then
                DebugPrint("OrderIPOPOT:0121", "Log.txt")
                mess = "失敗(１銘柄につき２件以上の需要申告はできません)"
                result = -2
                GoTo Withend
            End If
            If InStr(n, "数量は申込株数単位の倍数で入力して下さい", CompareMethod.Text) > 0 Then
                DebugPrint("OrderIPOPOT R:0122", "Log.txt")
                mess = "失敗(申告数量が申込株数単位になっていません)"
                result = -2
                GoTo Withend
            End If
            If InStr(n, "株式買付可能額を確認してください", CompareMethod.Text) > 0 Then
                DebugPrint("OrderIPOPOT R:0123", "Log.txt")
                mess = "失敗(買付可能額を超えています)"
                result = -2
                GoTo Withend
            End If
            If InStr(n, "価格は、仮条件の範囲内で指定してください", CompareMethod.Text) > 0 Then
                DebugPrint("OrderIPOPOT R:0124", "Log.txt")
                mess = "失敗(価格が仮条件の範囲外です)"
                result = -2
                GoTo Withend
            End If
            If InStr(n, "価格は刻み値の倍数で入力して下さい", CompareMethod.Text) > 0 Then
                DebugPrint("ClassKabucomE2::OrderIPOPOT R:0125", "Log.txt")
                mess = "失敗(価格が刻み値の倍数に一致しません)"
                result = -2
                GoTo Withend
            End If

            ' This confirmation notice is also treated as a failure and stops before submission.
            If InStr(n, "以下の内容をご確認ください。", CompareMethod.Text) > 0 Then
                DebugPrint("ClassKabucomE2::OrderIPOPOT R:013", "Log.txt")
                mess = "失敗(申込内容を確認ください)"
                result = -2
                GoTo Withend
            End If

            ' Test mode stops before the password is entered and the order is submitted, and it
            ' reports success.
            If m_option_Testmode = True Then
                GoTo TEST
            End If
            DebugPrint("OrderIPOPOT R:014", "Log.txt")
            ' The password is serialized with JsonConvert so that it is inserted as a quoted,
            ' escaped JavaScript string literal.
            Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('input[name=Password]').value=" & Newtonsoft.Json.JsonConvert.SerializeObject(m_pass) & ";")
            Await view2.ExecuteScriptAsync("e=document.querySelector('input[name=""B3""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete("footer", 0, 0)
            Thread.Sleep(m_option_sleep)

            DebugPrint("ClassKabucomE2::OrderIPOPOT R:015", "Log.txt")
            n = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
            ' The InStr position is used as a Boolean, so any nonzero position counts as accepted.
            If InStr(n, "ブックビルディングを受付しました", CompareMethod.Text) Then
                mess = "成功"
                result = 1
            Else
                If InStr(n, "パスワードが間違っています", CompareMethod.Text) > 0 Then
                    mess = "失敗(パスワードエラー)"
                    result = -2
                Else
                    ' Any other final page text is reported as a failure.
                    mess = "失敗(取消エラー)"
                    result = -2
                End If
            End If
            ' Exit Try skips the test-mode block, so a real submission is not overwritten by the
            ' test-success message.
            Exit Try

TEST:
            DebugPrint("ClassMonexE::OrderIPOPOT R:016", "Log.txt")
            mess = "テスト成功"
            result = 1

        Catch ex As Exception
            ' An exception also sets ReturnCd to 8, the same code that LoginT's failure path
            ' checks for.
            DebugPrint("ClassKabucomE2::OrderIPOPOT R:099", "Log.txt")
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
            result = -2
        End Try
Withend:

        DebugPrint("ClassMonexE::OrderIPOPOT R:017", "Log.txt")
        ' FinishSW is set on every path, including early failures and exceptions.
        FinishSW = 1

End Function
End Class
