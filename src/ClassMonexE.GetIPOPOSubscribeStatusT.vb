' Collects a list of IPO subscription entries for the logged-in user by driving an embedded
' WebView2 browser through the broker's pages, logging in first when the current page does not
' look like a logged-in session. Each entry is appended to Plist as a code and status pair, one
' per line. Failures are reported through errmess, and FinishSW is set to 1 once the routine ends,
' whatever the outcome.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Threading
Imports System
Imports Microsoft.VisualBasic
Imports Newtonsoft
Imports System.Drawing.Imaging
Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE


#Region "マネックス"
    Public Async Function GetIPOPOSubscribeStatusT(ByVal a区分 As String) As Task Implements IClassMonexE.GetIPOPOSubscribeStatusT
        Dim i, j As Integer
        Dim s_table1(,), s_table2(,) As String
        Dim maxi As Integer
        Dim tmp, p1, p7 As String

        ' Both tables are sized for up to 1000 rows and 20 columns, which GetTableCells fills
        ' along with the row count maxi.
        ReDim s_table1(1000, 20)
        ReDim s_table2(1000, 20)
        DebugPrint("ClassMonexE::GetIPOPOSubscribeStatust R:000", "Log.txt")
        Plist = ""
        Try
            If AssignForm("マネックス", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync()
            End If
            ' i first serves as a login flag: 1 means the visible page is a non-login page under
            ' the site's pc path.
            i = 0

            If Form.Visible = True Then
                If view2.CoreWebView2.DocumentTitle <> "ログイン／マネックス証券" And InStr(view2.CoreWebView2.Source, "monex.co.jp/pc/") > 0 Then
                    i = 1 'ログイン状態
                End If
            End If

            If i = 1 Then
                Await DispatchByText("a", "MY PAGE", 1)
                Await EdgeComplete("footer_common", 0, 0)
                Await Sleep(m_option_sleep)

                ' A page body without the last-login text is treated as logged out, so the flag
                ' falls back to 0 and LoginT runs below.
                tmp = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(tmp, "最終ログイン") = 0 Then
                    i = 0
                End If
            End If

            If i = 0 Then
                Await LoginT()
                ' Exit Try skips the scraping but still reaches FinishSW = 1 after the Try block.
                If ReturnCd = 8 Or ReturnCd = -1 Then
                    errmess = "失敗(ログインエラー)"
                    Exit Try
                End If
                If ReturnCd = 9 Then
                    errmess = "失敗(IE TimeOut)"
                    Exit Try
                End If
                Await Sleep(m_option_sleep)
            End If

            DebugPrint("ClassMonexE::GetIPOPOSubscribeStatust R:001", "Log.txt")
            Await DispatchByText("a", "株式取引", 1)
            Await EdgeComplete("footer_common", 0, 0)
            Await Sleep(m_option_sleep)
            ' The two CSS-selector clicks walk the stock menu to the IPO order list, each waiting
            ' up to 20000 for the element.
            Await QueryClick("document.querySelector('#gn_service- > div.l-main > div.maininfo > div > div > div.col-xs-3 > div.local-navi-block.type-separate-line > ul > li:nth-child(1) > a')", 20000)
            Await Sleep(m_option_sleep)
            Await QueryClick("document.querySelector('#gn_service-lm_ipo > div.l-main > div:nth-child(2) > div > div.col-xs-3 > div > div > div.local-navi-block.border-bottom.type-dashed > ul > li.lm_ipoorder > a')", 20000)
            Await Sleep(m_option_sleep)
            DebugPrint("ClassMonexE::GetIPOPOSubscribeStatust R:002", "Log.txt")
            html = ConvHTML(Await view2.ExecuteScriptAsync("tbl=document.querySelector('table.table-block.type-bg-02.type-border-01.s-mb-10').outerHTML;"))
            ' This message means there are no demand declarations or purchase applications, so
            ' Plist stays empty and no error is set.
            If InStr(html, "需要申告、購入申込はありません。") > 0 Then
                Exit Try
            End If


            GetTableCells(html, s_table1, s_table2, maxi)
            For i = 1 To maxi
                ' Row 1 is skipped and only rows 3, 5, 7 and so on are read, so each entry takes a
                ' pair of table rows.
                If i > 1 And i Mod 2 = 1 Then
                    j = InStr(s_table1(i, 1), "&nbsp;")
                    ' The first odd row without "&nbsp;" in column 1 ends the listing.
                    If j = 0 Then
                        Exit For
                    End If
                    ' Takes the four characters just before the first "&nbsp;" in column 1 as the
                    ' code, e.g. "1234&nbsp;..." gives j = 5 and Mid(..., 1, 4) = "1234".
                    p1 = Mid(s_table1(i, 1), j - 4, 4)
                    ' Column 7 of the same row supplies the status stored after the code.
                    p7 = Trimt(s_table1(i, 7))
                    DebugPrint("ClassMonexE::GetIPOPOSubscribeStatust R:003 " & p1 & "," & p7, "Log.txt")
                    Plist = Plist & p1 & "," & p7 & vbCrLf
                End If
            Next
        Catch ex As Exception
            DebugPrint("ClassMonexE::GetIPOPOSubscribeStatust R:004", "Log.txt")
            errmess = "システムエラー(" & ex.Message & ")"
        End Try
        DebugPrint("ClassMonexE::GetIPOPOSubscribeStatust R:005", "Log.txt")
        ' This is set on every path, including early exits and exceptions.
        FinishSW = 1
    End Function


#End Region

#Region "マネックス書込"
    Public Async Function Check_ErrorDisplay() As Task
        txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementById('error_display');e.innerText;")
        ' The script result comes back as a quoted string, so quotes are stripped before testing;
        ' any remaining text sets result to 0 and becomes the failure message.
        If Replace(txt, Chr(34), "", 1, -1, CompareMethod.Text) <> "" Then
            result = 0
            errmess = "失敗(" & Replace(txt, Chr(34), "", 1, -1, CompareMethod.Text) & ")"
        Else
            errmess = ""
        End If
    End Function

#End Region

    ''' <summary>
    ''' Callback signature taking a window handle and an extra parameter and returning an IntPtr.
    ''' </summary>
    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr

End Class
