' Scrapes the IPO book-building selection list from a securities site through an embedded WebView2
' browser and flattens it into the shared text field Plist. An open session is reused only when
' the login screen is absent, the URL is on the kabu.co.jp domain and the my-page link leads to a
' page containing "SearchWord"; otherwise LoginT runs first. The method then follows two menu
' links, finds the table headed by the name column, splits it with GetTableCells and writes
' label/value lines. Callers read Plist and errmess.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Threading

Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2

    Public Async Function GetIPOPOInfoT(ByVal a区分 As String) As Task

        Const m_proc_name As String = "ClassKabucomE2::GetIPOPOInfoT"

        Dim Abuf(1000, 20) As String
        Dim Hbuf(1000, 20) As String
        Dim HIDX As Integer
        Dim i As Integer

        ' flg becomes 1 only when the current page passes both session checks; it stays 0 when the
        ' form is hidden, which forces a fresh login.
        Dim flg As Integer

        Try
            '---------------------------------------------------------
            ' ブラウザサービス初期化
            '---------------------------------------------------------
            If AssignForm("三菱UFJ eスマート", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            If Form.Visible Then
                DebugPrint($"{m_proc_name} R:001", "Log.txt")

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                Dim url As String
                url = view2.CoreWebView2.Source

                If InStr(html, "お客様ログイン画面", CompareMethod.Text) = 0 And
                   InStr(url, ".kabu.co.jp/", CompareMethod.Text) > 0 Then
                    flg = 1
                End If
            End If

            If flg = 1 Then
                DebugPrint($"{m_proc_name} R:002", "Log.txt")

                Await DispatchByHTML("a", "*マイページ*", 1)
                Await EdgeComplete("footer", 0, 0)
                Await Sleep(m_option_sleep)
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('body');e.outerHTML;"))

                If InStr(html, "SearchWord", CompareMethod.Text) = 0 Then
                    flg = 0
                End If
            End If

            If flg = 0 Then
                DebugPrint($"{m_proc_name} R:003", "Log.txt")

                Await LoginT()

                ' ReturnCd 8 and 9 from LoginT end the run with its message copied into errmess;
                ' any other code continues to the IPO menu.
                If ReturnCd = 8 Then
                    errmess = mess
                    GoTo proc_exit
                ElseIf ReturnCd = 9 Then
                    errmess = mess
                    GoTo proc_exit
                Else
                    Await Sleep(m_option_sleep)
                End If
            End If

            '---------------------------------------------------------
            DebugPrint($"{m_proc_name} R:004", "Log.txt")

            errmess = ""

            Await DispatchByText("a", "新規公開株（IPO）", 1)
            Await EdgeComplete("新規公開株（IPO）メニュー", 0, 0)
            Thread.Sleep(m_option_sleep)
            Await DispatchByText("a", "新規公開株銘柄選択", 1)
            Await EdgeComplete("新規公開株（IPO）　ブックビルディング銘柄選択", 0, 0)
            Thread.Sleep(m_option_sleep)
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            ' An empty IPO list is a normal outcome, so the method leaves with an empty errmess.
            If InStr(html, "該当するお取引情報はございません。", CompareMethod.Text) > 0 Then
                errmess = ""
                GoTo proc_exit
            End If

            '---------------------------------------------------------
            DebugPrint($"{m_proc_name} R:005", "Log.txt")

            ' HIDX first holds the number of tables on the page; it is then passed to
            ' GetTableCells and used as the last row index.
            HIDX = CInt(Await view2.ExecuteScriptAsync("document.getElementsByTagName('table').length;"))

            For i = 0 To HIDX - 1
                txt = Await view2.ExecuteScriptAsync("tbl=document.getElementsByTagName('table')[" & i.ToString & "];tbl.getElementsByTagName('td')[0].innerText;")
                ' ExecuteScriptAsync returns JSON-encoded strings, so the quotes are stripped
                ' before comparing the first cell with the header text.
                If Replace(txt, """", "", 1, -1, CompareMethod.Text) = "名称(コード/市場)" Then
                    html = ConvHTML(Await view2.ExecuteScriptAsync("document.getElementsByTagName('table')[" & i.ToString & "].outerHTML;"))
                    Exit For
                End If
            Next i

            ' Removes literal "\t" sequences left by the JSON encoding, and question marks.
            html = Replace(Replace(html, "\t", "", 1, -1, CompareMethod.Text), "?", "", 1, -1, CompareMethod.Text)

            Call GetTableCells(html, Abuf, Hbuf, HIDX)

            ' Each issue spans two rows. Odd rows (3, 5, …) give name, dates, tentative price and
            ' status. Even rows give handling status, purchase period, offer price and acceptance.
            ' With rows 3 to 6 filled, two blocks are written, each opened by "■■■". The loop
            ' stops at the first row whose first cell is empty.
            For i = 3 To HIDX
                DebugPrint($"{m_proc_name} R:006", "Log.txt")
                If Abuf(i, 1) = "" Then
                    Exit For
                End If
                If i = 3 Then
                    Plist = "■■■"
                ElseIf i Mod 2 = 1 Then
                    Plist = Plist & vbNewLine & "■■■"
                End If

                If i Mod 2 = 1 Then
                    '---------------------------------------------------------
                    Plist = Plist & vbNewLine & "名称(コード/市場) ," & Replace(Abuf(i, 1), "?", "", 1, -1, CompareMethod.Text)
                    Plist = Plist & vbNewLine & "公開予定日 ," & Abuf(i, 2)
                    Plist = Plist & vbNewLine & "ブックビルディング期間," & Abuf(i, 3)
                    ' Prices are wrapped in double quotes so commas inside them stay in one field.
                    Plist = Plist & vbNewLine & "仮条件価格,""" & Abuf(i, 4) & """"
                    Plist = Plist & vbNewLine & "受付状況 ," & Abuf(i, 5)
                Else
                    '---------------------------------------------------------
                    Plist = Plist & vbNewLine & "取扱状況," & Abuf(i, 1)
                    Plist = Plist & vbNewLine & "当社購入申込期間," & Abuf(i, 3)
                    Plist = Plist & vbNewLine & "募集・売出価格,""" & Abuf(i, 4) & """"
                    Plist = Plist & vbNewLine & "申込受付 ," & Abuf(i, 5)
                End If
            Next i

            DebugPrint($"{m_proc_name} R:007", "Log.txt")

        Catch ex As Exception
            DebugPrint("ClassKabucomE2::OrderIPOPOT R:099", "Log.txt")
            ' On any exception the partial list is discarded and the message is reported in
            ' errmess.
            Plist = ""
            errmess = "システムエラー(" & ex.Message & ")"
        End Try

proc_exit:
        DebugPrint("ClassKabucomE2::OrderIPOPOT R:008", "Log.txt")

        ' Set on every exit path, including early exits and errors.
        FinishSW = 1
    End Function

End Class
