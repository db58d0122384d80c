' Reads the IPO lottery applications listed on the broker's site in an embedded WebView2 browser
' and turns them into "code,status" lines in Plist. The flow reuses an existing session if one can
' be confirmed, otherwise logs in, then opens the application/lottery-result page and runs a
' script that extracts each listed issue's code and status as JSON. Problems are reported through
' errmess rather than by throwing, and FinishSW is raised once the routine ends.
' Check_ErrorDisplay is a separate helper that turns an on-page error element into errmess.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Threading.Tasks
Imports System.Text.RegularExpressions
Imports System.Environment

Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core

Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Partial Public Class ClassMizuhoE
    Inherits ClassBase


    Public Async Function GetIPOPOSubscribeStatusT(ByVal a区分 As String) As Task
        DebugPrint("GetIPOPOSubscribeStatusT R:001")
        ' Reset the shared result fields so a caller never sees output from an earlier run.
        ErrCd = 0
        errmess = ""
        Plist = ""

        Try
            If AssignForm("みずほ", m_userid, m_pass, m_meigi, Me) Then
                Await ModuleUnion.InitializeAsync()
            End If
            Dim aLogin = 0
            ' A session counts as possibly alive only when the form is showing, the page is not
            ' the login page, and the URL is under the site's web path.
            If Form.Visible = True Then
                Dim title = view2.CoreWebView2.DocumentTitle
                Dim URL = view2.CoreWebView2.Source
                If title <> "ログイン｜みずほ証券ネット倶楽部" And InStr(URL, "https://mnc.mizuho-sc.com/web") > 0 Then aLogin = 1
            End If

            If aLogin = 1 Then
                '　ホームボタン押下
                Await DispatchByText("a", "ホーム", 1)
                Await EdgeComplete("", 0, 0)
                Await ModuleUnion.Sleep(m_option_sleep)

                ' Going home and finding the last-login text confirms the session is still valid;
                ' otherwise aLogin drops back to 0 and a fresh login follows.
                Dim bodyText = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(bodyText, "前回ログイン日時") = 0 Then aLogin = 0
            End If
            If aLogin = 0 Then
                Await LoginT()
                ' ReturnCd 8 or -1 means the login failed and 9 means a timeout; Exit Try skips
                ' the scrape but still reaches FinishSW = 1.
                If ModuleUnion.ReturnCd = 8 Or ModuleUnion.ReturnCd = -1 Then
                    errmess = "失敗(ログインエラー)"
                    Exit Try
                ElseIf ModuleUnion.ReturnCd = 9 Then
                    errmess = "失敗(IE TimeOut)"
                    Exit Try
                End If
                Await ModuleUnion.Sleep(m_option_sleep)
            End If

            DebugPrint("GetIPOPOSubscribeStatusT R:002")


            ' 申込・取消・抽選結果照会ボタン押下
            Await DispatchByText("a", "申込・取消・抽選結果照会", 1)
            Await EdgeComplete("", 0, 0)

            Await ModuleUnion.Sleep(m_option_sleep)

            DebugPrint("GetIPOPOSubscribeStatusT R:003")

            ' Each issue spans two table rows: the row with the code span, then a row whose cells
            ' hold the status. The status defaults to 申込済, is taken from the first <p> of the
            ' second cell or else from the third cell, and for 当選 or 補欠 is replaced by the first
            ' cell's text.
            Dim script As String = "
        (function(){

            let tables = document.querySelectorAll('table');
            let targetTable = null;

            for(let t of tables){
                let cap = t.querySelector('caption');
                if(cap && cap.textContent.indexOf('抽選申込済銘柄') >= 0){
                    targetTable = t;
                    break;
                }
            }

            if(!targetTable){
                return JSON.stringify([]);
            }

            let tbody = targetTable.querySelector('tbody.list');
            if(!tbody){
                return JSON.stringify([]);
            }

            let rows = tbody.querySelectorAll('tr');
            let resultList = [];

            for(let i = 0; i < rows.length; i++){

                let tr = rows[i];
                let codeSpan = tr.querySelector('.col-stock .txt-code');
                if(!codeSpan) continue;

                let code = codeSpan.textContent.trim();

                if(i + 1 >= rows.length) continue;
                let tr2 = rows[i + 1];
                let tds = tr2.querySelectorAll('td');

                let status = '申込済';

                if(tds.length >= 2){

                    let ps = tds[1].querySelectorAll('p');

                    if(ps.length >= 1){
                        let p1 = ps[0].textContent.trim();
                        if(p1.length > 0){
                            status = p1;
                        }
                    } else {
                        if(tds.length >= 3){
                            let txt = tds[2].textContent.trim();
                            if(txt.length > 0){
                                status = txt;
                            }
                        }
                    }
                }

                // ★ 新仕様: 当選なら 1列目<td>のテキストを優先
                if(status === '当選' && tds.length >= 1){
                    let firstTd = tds[0].textContent.trim();
                    if(firstTd.length > 0){
                        status = firstTd;
                    }
                }
                if(status === '補欠' && tds.length >= 1){
                    let firstTd = tds[0].textContent.trim();
                    if(firstTd.length > 0){
                        status = firstTd;
                    }
                }

                resultList.push({ code: code, status: status });
            }

            return JSON.stringify(resultList);

        })();
        "
            Dim json = Await view2.CoreWebView2.ExecuteScriptAsync(script)

            ' The script returns a string, so ExecuteScriptAsync hands back a quoted, escaped JSON
            ' literal; trimming the outer quotes and unescaping turns "[{\"code\":...}]" into
            ' [{"code":...}] for deserialization.
            Dim list = JsonConvert.DeserializeObject(Of List(Of IpoItem))(
    Regex.Unescape(json.Trim(""""c))
)

            For Each item In list
                ' Each item becomes one CRLF-terminated line, e.g. code 1234 with default status
                ' gives "1234,申込済".
                Plist += item.code & "," & item.status & vbCrLf

            Next
            DebugPrint("GetIPOPOSubscribeStatusT R:004")

        Catch ex As Exception
            DebugPrint("GetIPOPOSubscribeStatusT R:005")
            errmess = "システムエラー(" & ex.Message & ")"
        End Try

        DebugPrint("ClassMizuhoE::GetPositionList R:006")
        ' Set on every path, including Exit Try and the Catch branch.
        FinishSW = 1
    End Function

    Public Async Function Check_ErrorDisplay() As Task
        ' The text comes back JSON-quoted, which is why the quotes are stripped before the
        ' emptiness test below.
        txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementById('error_display');e.innerText;")

        ' Any non-empty error text sets result to 0 and is wrapped into errmess; empty text clears
        ' errmess.
        If Replace(txt, """", "") <> "" Then
            result = 0
            errmess = "失敗(" & Replace(txt, """", "") & ")"
        Else
            errmess = ""
        End If
    End Function

    ''' <summary>
    ''' Callback signature of a window handle plus an IntPtr parameter, returning IntPtr.
    ''' </summary>
    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr


End Class
