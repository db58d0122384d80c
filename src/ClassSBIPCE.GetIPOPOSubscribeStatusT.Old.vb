' Drives an embedded WebView2 browser on a brokerage site to read the status of IPO/PO
' book-building subscriptions. The method first tries to reuse the current signed-in page and
' calls LoginT only when that check fails. It then clicks through to the IPO/PO book-building list
' and scrapes each entry's table cells with injected JavaScript. Each entry gets a status label,
' and the labels are joined into Plist as "code,status" lines. Results and failures go to the
' shared fields Plist, errmess, result and mess rather than a return value, and FinishSW is set to
' 1 at the end. Option Compare Text makes the plain "=" string tests in the classification
' text-compare.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Threading
Imports Newtonsoft.Json
Partial Public Class ClassSBIPCE
    Inherits ClassBase
    Implements IClassSbiE

    ''' <summary>
    ''' Output goes only through instance fields, so callers read Plist and errmess after awaiting,
    ''' with FinishSW = 1 marking completion.
    ''' </summary>
    Public Async Function GetIPOPOSubscribeStatusT(a区分 As String) As Task Implements IClassSbiE.GetIPOPOSubscribeStatusT
        Dim i As Integer
        Dim sRtn As Integer
        Dim sMess As String
        Dim str0 As String
        Dim str1 As String
        Dim sRss As String
        Dim sTypes As String
        Dim sStatus As String
        Dim sCode As String
        Dim str_js As String
        Dim sourcejs As String
        Dim Tables As List(Of StockEntry)
        Dim shohyoBegin As String

        Try
            Call DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000", "Log.txt")
            ' The WebView is initialized only when AssignForm returns True.
            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            sRtn = 0
            If Form.Visible = True Then
                Call DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-01", "Log.txt")
                sourcejs = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                str1 = view2.CoreWebView2.Source
                ' The existing session is reused only if all of these hold: the form is visible,
                ' the body has no login-prompt text, the URL is on the expected site, and the last
                ' login account is unchanged. Otherwise sRtn stays 0 and a fresh login runs below.
                If InStr(sourcejs, "お客様サイトへログイン", CompareMethod.Text) = 0 And InStr(str1, "sbisec.co.jp", CompareMethod.Text) > 0 And IsLastSbiProcessLoginAccountDifferent() = False Then
                    sRtn = 1
                End If
            End If
            If sRtn = 1 Then
                Call DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-02", "Log.txt")
                str0 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")
                ' The Or means that if any one of the three home-page markers is missing, the code
                ' clicks the home nav and re-reads the body before going on.
                If (InStr(str0, "ログイン履歴", CompareMethod.Text) = 0 Or
                        InStr(str0, "保有資産評価", CompareMethod.Text) = 0 Or
                            InStr(str0, "重要なお知らせ", CompareMethod.Text) = 0) Then
                    Await view2.ExecuteScriptAsync("document.querySelector('#home-global-nav')?.click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)

                    str0 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")

                End If
                If InStr(str0, "国内株式", CompareMethod.Text) > 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav')?.click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                End If
                ' This innerText check is final: if "国内株式" is still absent after navigating, sRtn
                ' becomes 0 and the code falls back to LoginT.
                str0 = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(str0, "国内株式", CompareMethod.Text) = 0 Then
                    sRtn = 0
                Else
                    sRtn = 1
                End If

            End If
            If sRtn = 0 Then
                Call DebugPrint("ClassSbiE::GetIPOPOSubscribeStatus R:000-03", "Log.txt")
                Await LoginT()
                ' ReturnCd 8 reuses LoginT's errmess text, and 9 means a timeout. Both set result
                ' to -2, and Exit Try jumps straight to FinishSW without clearing Plist.
                If ReturnCd = 8 Then
                    mess = errmess
                    result = -2
                    Exit Try
                ElseIf ReturnCd = 9 Then
                    mess = "失敗(IE TimeOut)"
                    result = -2
                    Exit Try
                End If
                Await Sleep(m_option_sleep)
                Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav')?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If

            Call DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:002", "Log.txt")
            ' Plist and errmess are cleared only from here on, so the failures below leave Plist
            ' empty.
            Plist = ""
            errmess = ""
            ' Every nav link whose trimmed text is exactly "IPO・PO" gets clicked.
            Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelectorAll('a.slc-nav-link').forEach(a=>{if(a.textContent.trim()==='IPO・PO')a.click();});")
            Await EdgeComplete(確認文, 0, 0)
            If ReturnCd = 8 Then
                Call DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT 新規上場株式ブックビルディング timeout", "Log.txt")
                errmess = "失敗(新規上場株式ブックビルディング timeout)"
                Exit Try
            ElseIf ReturnCd = 9 Then
                Call DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT 新規上場株式ブックビルディング 見つからず", "Log.txt")
                errmess = "失敗(新規上場株式ブックビルディング 見つからず)"
                Exit Try
            End If
            Await Sleep(m_option_sleep)

            Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('div[data-design=""seeds""] a.seeds-text-button-lg')?.click();")
            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)
            Dim sw As New Stopwatch
            sw.Restart()
            ' Polls the body HTML back to back with no delay until the book-building heading
            ' appears or m_option_timeout milliseconds pass. A timeout sets no error, so scraping
            ' still runs on whatever page is loaded.
            Do
                sourcejs = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(sourcejs, "新規上場株式ブックビルディング", CompareMethod.Text) <> 0 Then
                    Call DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:002-3", "Log.txt")
                    Exit Do
                Else
                    If m_option_timeout < sw.ElapsedMilliseconds Then
                        Call DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:002-4", "Log.txt")
                        Exit Do
                    End If
                End If
            Loop
            Call DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:003", "Log.txt")
            sMess = ""
            ' For each element with a name attribute, the script takes its next sibling element,
            ' finds a table nested inside a table, and collects the trimmed text of every td.
            ' Siblings lacking that structure are skipped.
            str_js = "
            (function() {
                let results = [];
                let anchors = document.querySelectorAll('a[name]');

                for (let i = 0; i < anchors.length; i++) {
                    let code = anchors[i].getAttribute('name');
                    let tbl = anchors[i].nextElementSibling;
                    if (!tbl) continue;

                    let innerTable = tbl.querySelector('table table');
                    if (!innerTable) continue;

                    let tds = innerTable.querySelectorAll('td');
                    let texts = [];
                    for (let j = 0; j < tds.length; j++) {
                        texts.push(tds[j].innerText.trim());
                    }

                    results.push({
                        code: code,
                        texts: texts
                    });
                }

                return results;
            })();
            "
            ' ExecuteScriptAsync returns the script's result serialized as JSON, which is why it
            ' can be deserialized straight into StockEntry objects.
            Dim sourcejs2 As String = Await view2.ExecuteScriptAsync(str_js)
            Tables = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of StockEntry))(sourcejs2)

            ' Any error here, such as a row with fewer than 24 cells or a null Tables, stops the
            ' loop and is reported in errmess. Entries already added stay in Plist.
            Try
                sRtn = 0
                For Each Table In Tables
                    For i = 0 To Table.texts.Count - 1
                    Next
                    sCode = Table.code
                    ' Fields are read by fixed cell position: 13 for type, 17 for lottery result,
                    ' 21 for the value compared against the result, and 23 for purchase status.
                    sTypes = Table.texts(13)
                    sRss = Table.texts(17)
                    sStatus = Table.texts(23)
                    shohyoBegin = Table.texts(21)
                    sMess = ""
                    ' Branch order decides ties. "繰上ならず" status wins first, and a result starting
                    ' with "当選" that also contains "補欠当選" becomes "当選/補欠当選".
                    If sStatus = "繰上ならず" Then
                        sMess = "繰上ならず"
                    ElseIf Left(sRss, 2) = "当選" And InStr(sRss, "補欠当選", CompareMethod.Text) > 0 Then
                        sMess = "当選/補欠当選"
                    ElseIf Left(sRss, 2) = "当選" Then
                        ' "購入済" applies when cell 21 contains the whole text of cell 17. For
                        ' example, sRss "当選" with a cell 21 containing "当選" gives "購入済".
                        If InStr(shohyoBegin, sRss, CompareMethod.Text) <> 0 Then
                            sMess = "購入済"
                        Else
                            sMess = "当選"
                        End If
                    ElseIf Left(sRss, 4) = "補欠当選" Then
                        If InStr(shohyoBegin, sRss, CompareMethod.Text) <> 0 Then
                            sMess = "購入済"
                        Else
                            sMess = "補欠当選"
                        End If
                    ElseIf Left(sRss, 2) = "落選" Then
                        sMess = "落選"
                    ElseIf Left(sRss, 5) = "抽選対象外" Then
                        sMess = "抽選対象外"
                    ElseIf sStatus <> "-" Then
                        sMess = "購入済"
                    ElseIf sTypes <> "-" Then
                        sMess = "申込中"
                    End If
                    If sMess <> "" Then
                        Call DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:004", "Log.txt")
                        ' sRtn is reused here as a first-line flag. For example, entries A → "当選"
                        ' and B → "落選" produce "A,当選" + vbCrLf + "B,落選".
                        If sRtn = 0 Then
                            Plist = sCode & "," & sMess
                            sRtn = 1
                        Else
                            Plist = Plist & vbCrLf & sCode & "," & sMess
                        End If
                    End If
                Next

            Catch ex As Exception
                errmess = "システムエラー(" & ex.Message & ")"
            End Try
        Catch ex As Exception
            Call DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:005", "Log.txt")
            ' Unlike the inner handler, the outer one discards any partial Plist.
            Plist = ""
            errmess = "システムエラー(" & ex.Message & ")"
        End Try
        ' Every Exit Try above also lands here, so FinishSW is set on success and failure alike.
        FinishSW = 1
        Call DebugPrint("ClassSBIPCE::GetIPOPOSubscribeStatusT R:006", "Log.txt")
    End Function
End Class
