' Collects details of each listed public offering from the broker's web pages into the CSV-like
' text in mess, with failures reported in errmess. It reuses the open WebView2 session when the
' page shows a signed-in state; otherwise it calls LoginT first. It then opens the offerings list,
' clicks each row's link in turn, reads the issue name and detail table, and returns to the list
' before the next row. FinishSW is set and the form is closed whether it succeeds, fails sign-in
' or throws.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Microsoft.Web.WebView2.Core
Imports System.Threading.Tasks
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Partial Public Class ClassMizuhoE
    Inherits ClassBase

    Public Async Function GetIPOPOInfoT(ByVal a区分 As String) As Task
        Dim url As String
        Dim aLogin As Integer
        Dim body As String
        ' GetTableCells fills these from index 1, with the label in column 1 and its value in
        ' column 2.
        Dim cells(1000, 20), hrefs(1000, 20) As String
        Dim rowCount, Lp, Lp2, Lim As Integer
        Dim 銘柄名 As String
        Dim ss As String

        DebugPrint("GetIPOPOInfoT R:001", "Log.txt")

        Try

            Dim tbl As String
            Dim cnt As Integer

            '共通ログインルーチン
            If AssignForm("みずほ", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            'ログインしているかを調べる
            aLogin = 0
            If Form.Visible Then
                body = view2.CoreWebView2.DocumentTitle
                url = view2.CoreWebView2.Source
                ' A page counts as signed in only if its title is not the sign-in title and its
                ' URL is under the site's web path.
                If body <> "ログイン｜みずほ証券ネット倶楽部" And InStr(url, "https://mnc.mizuho-sc.com/web", CompareMethod.Text) > 0 Then
                    aLogin = 1
                End If
            End If

            If aLogin = 1 Then
                Await DispatchByText("a", "ホーム", 1)

                Await EdgeComplete("", 0, 0)

                '対策１：ウェイトを入れる
                Await Sleep(m_option_sleep)

                '前回ログイン日時というのが出ていればログインしている
                body = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")

                ' A home page without the last-login text means the session has expired, so the
                ' code falls through to LoginT.
                If InStr(body, "前回ログイン日時", CompareMethod.Text) = 0 Then
                    '出ていない場合
                    aLogin = 0
                End If
            End If

            'ログインする
            If aLogin = 0 Then

                Await LoginT()

                ' Every sign-in failure skips the offering pages and keeps its message in errmess.
                If ReturnCd = 8 Or ReturnCd = -1 Then
                    errmess = "失敗(ログインエラー)"
                    GoTo crt2
                End If
                If ReturnCd = 9 Then
                    errmess = "失敗(IE TimeOut)"
                    GoTo crt2
                End If

                Await Sleep(m_option_sleep)
            End If

            mess = ""
            errmess = ""

            DebugPrint("GetIPOPOInfoT R:002", "Log.txt")

            Await DispatchByText("a", "IPO/PO(募集・売出し銘柄)", 1)

            Await EdgeComplete("新規/既公開株式等の募集・売出し", 0, 0)

            Await Sleep(m_option_sleep)

            ' ExecuteScriptAsync returns the row count as JSON text, which Option Strict Off
            ' converts to Integer.
            cnt = Await view2.ExecuteScriptAsync("tbl=document.getElementsByClassName('tblMod02 mgt10t')[0];" & "tbl.getElementsByTagName('tr').length;")

            ' For example, a table of 4 rows gives Lim 3, so rows 1 to 3 are clicked in turn.
            Lim = cnt - 1

            For Lp = 1 To Lim

                DebugPrint("GetIPOPOInfoT R:003", "Log.txt")

                ' Row Lp's second-cell link gets a synthetic click, and the page then navigates to
                ' that issue's detail page.
                ss = "e=document.querySelector('table.tblMod02.mgt10t tr:nth-child(" & Lp & ") > td:nth-child(2) a');" & "var evt = document.createEvent('MouseEvents');" & "evt.initEvent('click', false, true);" & "e.dispatchEvent(evt);"

                Await view2.ExecuteScriptAsync(ss)

                Await EdgeComplete("新規公開株式等－銘柄情報", 0, 0)

                Await Sleep(m_option_sleep)

                tbl = Await view2.ExecuteScriptAsync("document.querySelector('h2.headMod04').innerText;")

                銘柄名 = trimx_noLcase(tbl, 0)

                tbl = Await view2.ExecuteScriptAsync("document.querySelector('table.tblMod01.mgt10t').outerHTML;")

                ' The HTML arrives as a JSON string, so literal \t escapes and question marks are
                ' removed before cells are parsed.
                GetTableCells(Replace(Replace(ConvHTML(tbl), "\t", ""), "?", ""), cells, hrefs, rowCount)

                ' Each issue's block starts with a ■■■ marker, with a line break before every
                ' block after the first.
                If Lp = 1 Then
                    mess = "■■■"
                Else
                    mess = mess & vbCrLf & "■■■"
                End If

                mess = mess & vbCrLf & "銘柄," & 銘柄名

                For Lp2 = 1 To rowCount

                    ' Rows 3 and 4 are written in double quotes, so commas in their values stay in
                    ' one field.
                    If Lp2 = 3 Or Lp2 = 4 Then
                        mess = mess & vbCrLf & cells(Lp2, 1) & ",""" & cells(Lp2, 2) & """"
                    Else
                        mess = mess & vbCrLf & cells(Lp2, 1) & "," & cells(Lp2, 2)
                    End If
                Next

                ' Pressing the back button returns to the list, so the next row's selector finds
                ' the list table.
                Await DispatchByHTML("input", "*value=戻る*", 1)

                Await EdgeComplete("", 0, 0)

                Await Sleep(m_option_sleep)
            Next

crt2:

        Catch ex As Exception
            DebugPrint("ClassMizuhoE::GetPositionList R:004", "Log.txt")
            mess = ""
            errmess = "システムエラー(" & ex.Message & ")"
        End Try

        ' This runs after normal finish, sign-in failure and exceptions alike.
        FinishSW = 1

        DebugPrint("GetIPOPOInfoT R:002", "Log.txt")

        Try
            If Form.Visible Then
                view2.Stop()
                Form.Close()
            End If
        Catch ex As Exception

        End Try

    End Function

End Class
