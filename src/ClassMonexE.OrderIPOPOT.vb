' Places an IPO demand declaration on a broker web site by driving the WebView2 control view2
' through its pages, and reports the outcome in the shared fields result, errmess and mess. An
' already open session is reused only when the page and its "最終ログイン" text confirm it; otherwise
' LoginT runs and its ReturnCd is mapped to a result. The method then opens the IPO list, finds
' the row for the requested code, follows its declaration link, clears any unread-document
' screens, fills in quantity and price, and reads the confirmation page. Test mode stops there;
' otherwise the trading PIN is entered on the on-screen keyboard and the final page text sets the
' result. Option Compare Text makes the string comparisons below, such as the code match,
' case-insensitive.
Option Compare Text

Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE

    ''' <summary>
    ''' result is 1 on success, -1 on a page-reported or lookup failure, and -2 on a login failure
    ''' or exception. An avalue of 0 selects the second orderNari option and sets no price; any
    ''' other value selects the first option and is written into orderPrc. a株数 is written as the
    ''' quantity text.
    ''' </summary>
    Public Async Function OrderIPOPOT(a区分, aCode, a株数, avalue, aIPOPoint, a電話番号) As Task Implements IClassMonexE.OrderIPOPOT
        DebugPrint("ClassMonexE::OrderIPOPOT R:000", "Log.txt")
        mess = ""
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim cnt As Integer
        Dim s As String
        Dim p As String
        Dim v As Object
        Dim str As String
        Dim Url As String

        Try
            ' InitializeAsync is awaited only when AssignForm returns True.
            If AssignForm("マネックス", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync()
            End If

            cnt = 0
            ' cnt = 1 marks a session worth reusing: the form is visible, the title is not the
            ' login page, and the current source lies under the site's pc path.
            If Form.Visible = True Then
                If view2.CoreWebView2.DocumentTitle <> "ログイン／マネックス証券" And InStr(view2.CoreWebView2.Source, "monex.co.jp/pc/", CompareMethod.Text) > 0 Then
                    cnt = 1
                End If
            End If

            If cnt = 1 Then
                ' A reused session must also show "最終ログイン" on MY PAGE; if that text is missing,
                ' cnt falls back to 0 and a full login follows.
                Await DispatchByText("a", "MY PAGE", 1)
                Await EdgeComplete("footer_common", 0, 0)
                Await Sleep(m_option_sleep)

                '最終ログイン判定
                s = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(s, "最終ログイン", CompareMethod.Text) = 0 Then
                    cnt = 0
                End If
            End If

            If cnt = 0 Then
                '*****ログイン処理*****
                Await LoginT()
                ' ReturnCd 8 or -1 is a failed login and maps to -2, while 9 is a timeout and maps
                ' to -1.
                If ReturnCd = 8 Or ReturnCd = -1 Then
                    errmess = "失敗(ログインエラー)"    'ログインエラー
                    result = -2
                    GoTo L_END
                ElseIf ReturnCd = 9 Then
                    errmess = "失敗(IE TimeOut)"    'IE TimeOut
                    result = -1
                    GoTo L_END
                End If
                Await Sleep(m_option_sleep)
            End If

            '*****トップメニュー*****
            DebugPrint("ClassMonexE::OrderIPOPOT R:001", "Log.txt")
            Await DispatchByText("a", "株式取引", 1)
            Await EdgeComplete("footer_common", 0, 0)
            Await Sleep(m_option_sleep)

            '*****国内・海外IPO/PO一覧*****
            DebugPrint("ClassMonexE::OrderIPOPOT R:002", "Log.txt")
            ' These selectors follow the exact page layout, so any change to the site's menus
            ' makes QueryClick miss the link.
            Await QueryClick("document.querySelector('#gn_service- > div.l-main > div.maininfo > div > div > div.col-xs-3 > div.local-navi-block.type-separate-line > ul > li:nth-child(1) > a')", 20000)
            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)

            '*****IPO仮条件一覧*****
            Await QueryClick("document.querySelector('#gn_service-lm_ipo > div.l-main > div:nth-child(2) > div > div.col-xs-3 > div > div > div.local-navi-block.border-bottom.type-dashed > ul > li.lm_ipodesc > a')", 20000)
            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)

            p = ""
            '*****銘柄コード・需要申込*****
            DebugPrint("ClassMonexE::OrderIPOPOT R:003", "Log.txt")
            ' ExecuteScriptAsync returns JSON text, which VB converts to Integer here. A table of
            ' exactly 5 rows is treated as listing no IPO.
            j = Await view2.ExecuteScriptAsync("tbl=document.getElementsByClassName('table-block type-bg-02 type-border-01')[0];tbl.getElementsByTagName('tr').length;")
            If j = 5 Then
                errmess = "失敗(取扱い中のIPO銘柄がありません)"
                result = -1
                GoTo L_END
            End If

            cnt = 0
            ' Each listing spans four rows, so only rows 1, 5, 9 and so on are read; with j = 13
            ' the loop checks rows 1, 5 and 9. Mid takes the four characters before the closing
            ' JSON quote: for "ABC 1234" in quotes, length 10, Mid(p, 6, 4) gives 1234.
            For i = 1 To j - 4
                If i Mod 4 = 1 Then
                    s = Await view2.ExecuteScriptAsync("document.querySelector('.table-block.type-bg-02.type-border-01 tr:nth-child(" + CStr(i) + ")> td:nth-child(2)').innerText;")
                    p = s
                    If Mid(p, Len(p) - 4, 4) = aCode Then
                        cnt = 1
                        ' Leaving the loop keeps i on the matched row, whose declaration link sits
                        ' in row i + 1.
                        Exit For
                    End If
                End If
            Next

            DebugPrint("ClassMonexE::OrderIPOPOT R:004", "Log.txt")
            If cnt = 0 Then
                errmess = "失敗(銘柄コードが見つかりません)"
                result = -1
                GoTo L_END
            End If

            '***** 銘柄コード・需要申込処理*****
            DebugPrint("ClassMonexE::OrderIPOPOT R:005", "Log.txt")
            s = Await view2.ExecuteScriptAsync("document.querySelector('.table-block.type-bg-02.type-border-01 tr:nth-child(" + CStr(i + 1) + ") a').innerText;")
            p = s
            ' Chr(34) is stripped because the script result is a quoted JSON string.
            If Replace(p, Chr(34), "") <> "需要申告" Then
                errmess = "失敗(指定銘柄の需要申告を受け付けていません)"
                result = -1
                GoTo L_END
            End If

            DebugPrint("ClassMonexE::OrderIPOPOT R:006", "Log.txt")
            s = Await view2.ExecuteScriptAsync("e=document.querySelector('.table-block.type-bg-02.type-border-01 tr:nth-child(" + CStr(i + 1) + ") a').href;")
            ' Url is kept so the declaration page can be reopened at L_050 after each unread
            ' document is handled.
            Url = Replace(s, Chr(34), "")

' L_050 is re-entered until the declaration page no longer shows "未閲覧書面一覧".
L_050:
            view2.CoreWebView2.Navigate(Url)

            Await EdgeComplete("footer_common", 0, 0)
            Await Sleep(m_option_sleep)

            '未閲覧書面確認
            s = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
            If InStr(s, "未閲覧書面一覧", CompareMethod.Text) > 0 Then
                DebugPrint("ClassMonexE::OrderIPOPOT R:007", "Log.txt")
                s = Await view2.ExecuteScriptAsync("document.getElementsByClassName('al-l').length;")
                j = s
                ' Because of the GoTo at the end of the body, each pass opens only the first al-l
                ' link, clicks the confirm button inside the frame named CT, and reloads the
                ' declaration page, where the check repeats.
                For i = 0 To j - 1
                    s = Await view2.ExecuteScriptAsync("e=document.getElementsByClassName('al-l')[" + CStr(i) + "];e=e.getElementsByTagName('a')[0];e.href;")
                    str = Replace(s, Chr(34), "")
                    view2.CoreWebView2.Navigate(str)

                    Await EdgeComplete("footer_common", 0, 0)
                    Await Sleep(m_option_sleep)
                    s = Await view2.ExecuteScriptAsync("f=document.getElementsByName('CT')[0];e=f.contentWindow.document.getElementsByClassName('text-button-or')[0];e.click();")
                    GoTo L_050
                Next

                GoTo L_050
            End If

            ' The checked state is compared as a Boolean, so the first taxAccKbn option is clicked
            ' only when it reads false, which keeps a click from clearing it.
            v = Await view2.ExecuteScriptAsync("document.getElementsByName('taxAccKbn')[0].checked;")
            If v = False Then
                s = Await view2.ExecuteScriptAsync("document.getElementsByName('taxAccKbn')[0].click();")
            End If

            v = Await view2.ExecuteScriptAsync("document.getElementsByName('priority')[0].checked;")
            ' The script returns JSON text, so a checked box comes back as "true" and is then
            ' unchecked.
            If v = "true" Then
                If v = True Then
                    s = Await view2.ExecuteScriptAsync("document.getElementsByName('priority')[0].checked = false;")
                End If
            End If

            DebugPrint("ClassMonexE::OrderIPOPOT R:008", "Log.txt")
            ' The quantity is set by assigning the field value directly. Its text goes unescaped
            ' into the script literal.
            s = Await view2.ExecuteScriptAsync("e=document.getElementsByName('orderNominal')[0];e.value='" & a株数 & "';")

            If avalue = 0 Then
                ' A synthetic click event (not bubbling, cancelable) is dispatched on the radio
                ' button instead of calling click().
                s = Await view2.ExecuteScriptAsync("e=document.getElementsByName('orderNari')[1];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Else
                s = Await view2.ExecuteScriptAsync("e=document.getElementsByName('orderNari')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                s = Await view2.ExecuteScriptAsync("e=document.getElementsByName('orderPrc')[0];e.value='" & avalue & "';")
            End If

            '* 申込内容の確認画面へ *
            DebugPrint("ClassMonexE::OrderIPOPOT R:009", "Log.txt")
            ' The first text-button-or button submits the form to the confirmation screen.
            s = Await view2.ExecuteScriptAsync("e=document.getElementsByClassName('text-button-or')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await EdgeComplete("footer_common", 0, 0)
            Await Sleep(m_option_sleep)

            ' html holds the JSON-encoded outerHTML of the body. InStr still finds the plain
            ' Japanese messages in it.
            html = (Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            ' The specific messages are checked first, then any errormessage element, and finally
            ' the absence of the "実行する" button as a catch-all.
            If InStr(html, "お客様は、この銘柄について既に申告済です", CompareMethod.Text) > 0 Then
                DebugPrint("OrderIPOPO R:0141", "Log.txt")
                errmess = "失敗(既に申告済です)"
                result = -1
                GoTo L_END
            End If

            If InStr(html, "注文数量をご確認ください", CompareMethod.Text) > 0 Then
                DebugPrint("ClassMonexE::OrderIPOPOT R:009-1", "Log.txt")
                errmess = "失敗(注文数量をご確認ください)"
                result = -1
                GoTo L_END
            End If

            If InStr(html, "仮条件の範囲内でお申込ください", CompareMethod.Text) > 0 Then
                DebugPrint("ClassMonexE::OrderIPOPOT R:009-2", "Log.txt")
                errmess = "失敗(価格が仮条件の範囲外です)"
                result = -1
                GoTo L_END
            End If

            If InStr(html, "正しい刻み値でお申込ください", CompareMethod.Text) > 0 Then
                DebugPrint("ClassMonexE::OrderIPOPOT R:009-3", "Log.txt")
                errmess = "失敗(価格が刻み値の倍数に一致しません)"
                result = -1
                GoTo L_END
            End If

            If InStr(html, "errormessage", CompareMethod.Text) > 0 Then
                DebugPrint("ClassMonexE::OrderIPOPOT R:009-4", "Log.txt")
                s = Await view2.ExecuteScriptAsync("document.getElementsByClassName('errormessage')[0].innerText;")
                p = Replace(s, Chr(34), "")
                errmess = "失敗(" + p + ")"
                DebugPrint(errmess)
                result = -1
                GoTo L_END
            End If

            If InStr(html, "実行する", CompareMethod.Text) = 0 Then
                errmess = "失敗(申込条件エラー)"
                result = -1
                GoTo L_END
            End If

            ' In test mode, no PIN is entered and nothing is submitted. The run still reports
            ' result 1 with "テスト成功".
            If m_option_Testmode = True Then    'テストの時
                GoTo Test_End
            End If

            '* 取引パスワード *
            DebugPrint("ClassMonexE::OrderIPOPOT R:010", "Log.txt")
            ' The script returns the text "null" when there is no pinNo field, and PIN entry is
            ' then skipped.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.getElementsByName('pinNo')[0];e.outerHTML;")
            If html <> "null" Then
                s = Await view2.ExecuteScriptAsync("document.getElementsByName('pinNo')[0].focus();")
                ' Thread.Sleep blocks the calling thread for 100 ms, unlike the awaited Sleep used
                ' elsewhere.
                System.Threading.Thread.Sleep(100)
                Await DispatchByText("a", "セキュリティキーボードで入力", 1)
                System.Threading.Thread.Sleep(100)
                s = Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all'))[0].click();")

                '* Create pass on dic *

                Dim passdic As New Dictionary(Of String, Int32)
                Dim n As String
                Dim Findkey As Integer

                ' Maps each on-screen key's label to its index, so each PIN character is clicked
                ' on the key that shows it, whatever its position. A duplicate label makes Add
                ' throw, which ends in the Catch with result -2.
                cnt = Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all').length;")
                For i = 1 To cnt
                    s = Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all')[" + CStr(i - 1) + "].innerText;")
                    n = Replace(s, Chr(34), "")
                    passdic.Add(n, i - 1)
                Next

                j = Len(m_pin)
                ' The security keyboard link is dispatched again before the digits are clicked.
                Await DispatchByText("a", "セキュリティキーボードで入力", 1)
                System.Threading.Thread.Sleep(100)
                For k = 1 To j
                    n = Mid(m_pin, k, 1)
                    ' A PIN character that no key shows makes Item throw, which ends in the Catch.
                    Findkey = passdic.Item(n)
                    s = Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all')[" + CStr(Findkey) + "].click();")
                    System.Threading.Thread.Sleep(100)
                Next
            End If

            '* 注文発注処理 *
            s = Await view2.ExecuteScriptAsync("e=document.getElementsByClassName('text-button-or ml-90')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            ' The order button was clicked with the same synthetic event; the result page is read
            ' once the footer appears.
            Await EdgeComplete("footer_common", 0, 0)
            Await Sleep(m_option_sleep)

            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' Success is recognised only by this acceptance text. Every other page yields -1, with
            ' the generic message at the end as the fallback.
            If InStr(html, "需要申告を受け付けました", CompareMethod.Text) > 0 Then
                DebugPrint("OrderIPOPO R:011", "Log.txt")
                errmess = ""
                mess = "成功"
                result = 1
                GoTo L_END
            End If

            If InStr(html, "買付余裕額を超過する可能性があるためお客様の注文を受け付けることはできません", CompareMethod.Text) > 0 Then
                DebugPrint("OrderIPOPO R:011-1", "Log.txt")
                errmess = "失敗(申告可能額を超えています)"
                result = -1
                GoTo L_END
            End If

            If InStr(html, "取引パスワードエラー", CompareMethod.Text) > 0 Then
                errmess = "失敗(取引パスワードエラー)"    'パスワードエラー
                result = -1
                GoTo L_END
            End If

            If InStr(html, "errormessage", CompareMethod.Text) > 0 Then
                DebugPrint("OrderIPOPO R:011-2", "Log.txt")
                s = Await view2.ExecuteScriptAsync("document.getElementsByClassName('errormessage')[0].innerText;")
                p = Replace(s, Chr(34), "")
                errmess = "失敗(" + p + ")"
                result = -1
                GoTo L_END
            End If

            DebugPrint("OrderIPOPO R:011-3", "Log.txt")
            errmess = "失敗(需要申告実行エラー)"
            result = -1
            GoTo L_END

' Test_End is reached only from the test-mode jump, after all confirmation-page checks have
' passed.
Test_End:
            DebugPrint("ClassMonexE::OrderIPOPOT R:012", "Log.txt")
            errmess = ""
            mess = "テスト成功"
            result = 1

        Catch ex As Exception
            ' Any exception, including one from a missing element, sets ReturnCd to 8 and result
            ' to -2, the same values a failed login gives.
            DebugPrint("ClassMonexE::OrderIPOPOT R:013", "Log.txt")
            ReturnCd = 8
            errmess = "システムエラー(" + ex.Message + ")"
            result = -2
        End Try

L_END:
        DebugPrint("ClassMonexE::OrderIPOPOT R:014", "Log.txt")
        ' FinishSW is set on every path, including after an exception, since every exit reaches
        ' L_END.
        FinishSW = 1

    End Function

End Class
