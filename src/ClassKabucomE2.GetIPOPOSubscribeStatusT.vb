' Reads a web brokerage's IPO subscription inquiry pages through the shared WebView2 control and
' builds Plist as one "code,status" line per subscription. An open session is reused if the
' visible page is a logged-in page of the broker and its my-page shows a search field; otherwise
' LoginT is called first. The code then opens the inquiry table through the IPO menu and parses
' its rows. For rows showing a lottery result, it opens the detail page to compare won and applied
' shares, then goes back to the list. It follows "next" pager links back to Retry until the last
' page. Errors go to errmess, and FinishSW is set to 1 on every exit path.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Threading

Partial Public Class ClassKabucomE2
    Inherits ClassBase

    Public Async Function GetIPOPOSubscribeStatusT(ByVal a区分 As String) As Task
        Dim ir As Integer
        Dim p_text(,) As String

        'ポータイン
        Dim p_href(,) As String
        Dim table_row As Integer
        Dim p_seq() As String
        Dim p_url() As String
        Dim p_sort() As String
        Dim FindSW As Integer

        Dim s1 As String
        Dim s2 As String
        Dim i As Integer
        Dim temp As String
        Dim LinkStr As String
        Dim today As Date
        Dim sDate As String
        Dim url As String
        Dim txt As String

        ReDim p_href(1000, 20)
        ReDim p_text(1000, 20)
        ModuleUnion.ErrCd = 0
        errmess = ""
        ' Plist is cleared once here, so lines added on each page visited through Retry build up
        ' one list.
        Me.Plist = ""

        Try
            If AssignForm("三菱UFJ eスマート", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync()
            End If

            DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:001", "Log.txt")
            If ModuleUnion.Form.Visible = True Then
                ' The body HTML and URL decide whether the session can be reused: the page must
                ' not be the login screen and must be on the broker's domain.
                html = Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                url = ModuleUnion.view2.CoreWebView2.Source
                If (InStr(Me.html, "お客様ログイン画面", vbTextCompare) = 0) And (InStr(url, ".kabu.co.jp/", vbTextCompare) > 0) Then
                    FindSW = 1
                End If
            End If

            If FindSW = 1 Then
                DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:002", "Log.txt")
                Await DispatchByHTML("a", "*マイページ*", 1)
                Await EdgeComplete("footer", 0, 0)
                Await Sleep(m_option_sleep)
                html = ConvHTML(Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('body');e.outerHTML;"))
                ' If the my-page has no "SearchWord" text, the session is treated as logged out
                ' and FindSW falls back to 0 so LoginT runs.
                If InStr(Me.html, "SearchWord", vbTextCompare) = 0 Then FindSW = 0
            End If

            If FindSW = 0 Then
                DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:003", "Log.txt")
                Await LoginT()
                ' Return codes 8 and 9 from LoginT end the run with LoginT's message; any other
                ' code continues.
                If ReturnCd = 8 Then
                    Me.errmess = mess
                    GoTo exitFunc
                ElseIf ReturnCd = 9 Then
                    Me.errmess = mess
                    GoTo exitFunc
                Else
                    Await Sleep(m_option_sleep)
                End If
            End If

            mess = ""
            Me.errmess = ""

            ' Keeps the current URL up to and including the broker domain, then adds the
            ' members/trade path; detail-page links are joined onto this base.
            LinkStr = cutoff(ModuleUnion.view2.CoreWebView2.Source, "", ".kabu.co.jp/", 1, 0, 0) + ".kabu.co.jp/members/trade"

            DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:004", "Log.txt")
            Await DispatchByText("a", "新規公開株（IPO）", 1)
            Await EdgeComplete("新規公開株（IPO）メニュー", 0, 0)
            Threading.Thread.Sleep(m_option_sleep)

            Await DispatchByText("a", "新規公開株申込照会", 1)
            Await EdgeComplete("新規公開株（らくらくＢＢ）　申込照会", 0, 0)
            Threading.Thread.Sleep(m_option_sleep)

            html = ConvHTML(Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            ' When the inquiry shows no transactions, the run ends with a failure message and an
            ' empty Plist.
            If InStr(Me.html, "該当するお取引情報はございません。", vbTextCompare) > 0 Then
                Me.errmess = "失敗(IPO申込情報なし)"
                GoTo exitFunc
            End If

' Each pass re-reads the table on the current page, resets the row arrays, and appends that page's
' rows to Plist.
Retry:
            DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:005", "Log.txt")
            html = ConvHTML(Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('table.table1');e.outerHTML;"))

            ' Literal backslash-t pairs are removed and &amp; becomes &, so query strings in the
            ' detail links stay usable.
            Me.html = Replace(Replace(Me.html, "\t", ""), "&amp;", "&")

            '申込詳細データ切り出し
            GetTableCells(Me.html, p_text, p_href, table_row)

            ' Each page can hold at most 100 parsed rows, using indexes 1 to 100.
            ReDim p_seq(100)
            ReDim p_sort(100)
            ReDim p_url(100)
            FindSW = 0

            ' Row 1 of the parsed table is never read as a subscription.
            For i = 2 To table_row
                DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:006", "Log.txt")
                FindSW = FindSW + 1

                '今日から3か月前より前の申込は対象外
                today = Now()
                today = today.AddMonths(-3)
                sDate = today.ToString("yyyy/MM/dd")

                temp = p_text(i, 5)
                ' Rebuilds column 5 as yyyy/MM/dd from fixed character positions, so the
                ' separators do not matter: "2024年05月10日" becomes "2024/05/10".
                temp = Left(temp, 4) + "/" + Mid(temp, 6, 2) + "/" + Mid(temp, 9, 2)

                ' Zero-padded yyyy/MM/dd strings sort in date order, so this string comparison
                ' works as a date check. The first row older than the cutoff is dropped, together
                ' with the rest of this page's rows.
                If temp < sDate Then
                    ir = FindSW - 1
                    GoTo st_list
                End If

                ' The issue code is read from column 1 between a full-width "（" and "/". A second
                ' attempt allows a space before the bracket. A code that is still not 4 characters
                ' becomes "0000", and its status is left empty, so it is listed as "－".
                p_seq(FindSW) = cutoff(p_text(i, 1), "（", "/", 1, 0, 0)

                If Len(p_seq(FindSW)) <> 4 Then p_seq(FindSW) = cutoff(p_text(i, 1), " （", "/", 1, 0, 0)

                If Len(p_seq(FindSW)) <> 4 Then
                    p_seq(FindSW) = "0000"
                Else
                    p_sort(FindSW) = p_text(i, 6)

                    If p_sort(FindSW) = "抽選結果" Then
                        ' Drops the first two characters of the status cell's link and appends the
                        ' rest to LinkStr to form the detail-page URL.
                        p_url(FindSW) = LinkStr + Mid(p_href(i, 6), 3)
                    End If
                End If

                If InStr(p_sort(FindSW), vbCrLf) > 0 Then
                    p_sort(FindSW) = Replace(p_text(i, 6), vbCrLf, "")
                End If
            Next i

            ir = FindSW

st_list:
            DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:007", "Log.txt")

            ' Book-building statuses are shortened, and purchase statuses are kept. Lottery
            ' results are resolved on the detail page, and every other status becomes "－".
            For FindSW = 1 To ir

                If p_sort(FindSW) = "ブックビル申込済" Then
                    p_sort(FindSW) = "申込済"
                    GoTo st_next1
                End If

                If p_sort(FindSW) = "ブックビル取消済" Then
                    p_sort(FindSW) = "取消済"
                    GoTo st_next1
                End If

                If p_sort(FindSW) = "購入申込可" Then
                    p_sort(FindSW) = "購入申込可"
                    GoTo st_next1
                End If

                If p_sort(FindSW) = "購入申込済" Then
                    p_sort(FindSW) = "購入申込済"
                    GoTo st_next1
                End If

                If p_sort(FindSW) = "抽選結果" Then
                    ModuleUnion.view2.CoreWebView2.Navigate(p_url(FindSW))

                    Await EdgeComplete("新規公開株（らくらくＢＢ）　申込詳細", 0, 0)
                    Threading.Thread.Sleep(m_option_sleep)

                    DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:008", "Log.txt")
                    Await FindTagByText("td", "抽選結果（当選数 / 購入申込数）", 1)

                    ' TagNo comes from FindTagByText, so the cell after the label holds the
                    ' counts. The script result is JSON-quoted, which is why the quotes are
                    ' stripped next.
                    txt = Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByTagName('td')[" & TagNo + 1 & "].innerText;")
                    txt = Replace(txt, """", "")
                    ' For "100 株 / 200 株", s1 is "100" (won) and s2 is "200" (applied).
                    s1 = cutoff(txt, "", " 株 /", 1, 0, 0)
                    s2 = cutoff(txt, "株 / ", " 株", 1, 0, 0)

                    s1 = s1.Trim()
                    s2 = s2.Trim()

                    If s1 = "0" Then
                        p_sort(FindSW) = "落選"
                        GoTo st_next2
                    End If

                    If s1 = s2 Then
                        p_sort(FindSW) = "当選/購入済"
                        GoTo st_next2
                    End If

                    ' The comparison is on strings. A shorter won count, or a textually smaller
                    ' one, counts as a partial win: "100" and "200" give 一部当選/購入済.
                    If (Len(s1) < Len(s2)) Or (s1 < s2) Then
                        p_sort(FindSW) = "一部当選/購入済"
                        GoTo st_next2
                    End If

                    p_sort(FindSW) = "－"

st_next2:
                    ' Returns to the inquiry list so the next row and the pager checks run on the
                    ' list page.
                    ModuleUnion.view2.GoBack()
                    Await EdgeComplete("footer", 0, 0)
                    Await Sleep(m_option_sleep)

                    GoTo st_next1
                End If

                If p_sort(FindSW) = "－" Then
                    p_sort(FindSW) = "－"
                    GoTo st_next1
                End If

                p_sort(FindSW) = "－"

st_next1:
                DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:009", "Log.txt")

                Me.Plist = Me.Plist + p_seq(FindSW) + "," + p_sort(FindSW) + vbCrLf
            Next

            ' Pager text such as "11-20件／20件" (JSON-quoted, hence the quotes in the pattern) marks
            ' the last page when the range end equals the total: 20 equals 20.
            txt = Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByTagName('td').length;")
            ir = CInt(txt)

            For i = 0 To ir - 1

                Me.txt = Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByTagName('td')[" & i & "].innerText;")

                If Me.txt Like """*-*件／*件""" Then
                    If cutoff(Me.txt, "-", "件", 1, 0, 0) = cutoff(Me.txt, "／", "件", 1, 0, 0) Then
                        GoTo st_end
                    End If
                End If
            Next

            txt = Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByTagName('a').length;")
            ir = CInt(txt)

            ' Clicking the first link like "次の10件" loads the next page, and Retry parses it.
            For i = 0 To ir - 1
                Me.txt = Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & i & "].innerText;")

                If Me.txt Like """次の*件""" Then
                    Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & i & "].click();")
                    Await EdgeComplete("footer", 0, 0)
                    Await Sleep(m_option_sleep)
                    GoTo Retry
                End If
            Next i

            ' A page with neither the last-page pager text nor a next-page link is the last one.
            GoTo st_end

st_end:
        Catch ex As Exception
            ' Any exception ends the run with a system-error message, and Plist keeps the lines
            ' added before the failure.
            DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:099", "Log.txt")
            Me.errmess = "システムエラー(" + ex.Message + ")"
        End Try

exitFunc:
        DebugPrint("ClassKabucomE2::GetIPOPOSubscribeStatusT R:010", "Log.txt")
        ' Reached after normal completion, after the early GoTo exits and after the Catch.
        Me.FinishSW = 1
    End Function
End Class
