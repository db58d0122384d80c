' Drives a WebView2 page in two ways: it polls page scripts run through ExecuteScriptAsync until
' some body text or an element appears, and it finds elements by selector or by visible text and
' then triggers them. Results go into shared module state rather than return values. ReturnCd gets
' 1 (success) or 8 (timeout) from the two wait functions, and stat gets 1 or 0 from the
' text-dispatch functions. QueryDispatch and QueryClick call EdgeComplete without a keyword, so it
' returns with ReturnCd 1 after one script call and a half-second pause. Option Compare Text makes
' the VB string comparisons here case-insensitive.
Option Compare Text
Option Explicit On

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json

Imports System
Imports System.IO.Compression
Imports System.Windows
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Module ModuleUnion

    ''' <summary>
    '''  Edge 読み込み完了を待機する
    '''  keyword : HTML文字列に含まれる文字列を設定（完全一致）
    ''' 戻り値：READYSTATE_COMPLETE     1:成功
    '''             READYSTATE_TIMEOUT      8:失敗
    ''' </summary>
    ''' <param name="Timeout1"></param>
    ''' <param name="Timeout2"></param>
    ''' <returns></returns>
    Public Async Function EdgeComplete(Optional keyword As String = "", Optional ByVal Timeout1 As Integer = 0, Optional ByVal Timeout2 As Integer = 0) As Task

        Dim maxTimeout As Integer

        maxTimeout = Timeout1

        ' ReturnCd starts at 1, so an early exit for an empty keyword reports success.
        ReturnCd = 1

        ' タイムアウト時間未指定の場合パラメータファイルから取得
        If maxTimeout = 0 Then
            maxTimeout = ClassBase.m_option_timeout
        End If
        If Timeout2 = 0 Then
            ' With no Timeout2 given, the polling limit is half the option timeout; an option
            ' timeout of 10000 gives 5000.
            Timeout2 = ClassBase.m_option_timeout * 0.5
        End If

        ' READYSTATEがcompleteになるのを待つ
        ' ActiveXオブジェクトが破棄された場合の対応
        Dim source As Object = view2.CoreWebView2.Source

        ' The result is discarded; awaiting it makes the caller wait for one round trip to the
        ' page before Source is compared.
        Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

        If source <> view2.CoreWebView2.Source Then Await Task.Run(Sub()
                                                                       Dim obj As Object


                                                                   End Sub)

        ' 0.5秒待つ
        System.Threading.Thread.Sleep(500)

        Dim beginTest As Long

        beginTest = timeGetTime()

        ' Without a keyword the function returns here with ReturnCd still 1, which is how
        ' QueryDispatch and QueryClick use it.
        If keyword = "" Then Exit Function

NextTest:

        ' ExecuteScriptAsync returns its result JSON-encoded, so CompareHTML receives the body
        ' HTML as a quoted, escaped string.
        Dim txt As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

        If CompareHTML(txt, keyword) = True Then
            ReturnCd = 1
        Else
            ' Elapsed time counts from after the half-second pause, so the total wait is about 500
            ' ms plus Timeout2. Each failed check runs the script again straight away with no
            ' delay.
            If (timeGetTime() - beginTest) > Timeout2 Then
                ReturnCd = 8
            Else
                GoTo NextTest
            End If
        End If

    End Function

    ''' <summary>
    '''  Edge 読み込み完了を待機する
    '''  Selector : エレメントセレクター 要素が取得できるまで待つ
    ''' </summary>
    ''' <param name="Timeout1"></param>
    ''' <param name="Timeout2"></param>
    ''' <returns></returns>
    Public Async Function EdgeCompleteE(Selector As String, Optional ByVal Timeout1 As Integer = 0, Optional ByVal Timeout2 As Integer = 0) As Task

        Dim maxTimeout As Integer

        maxTimeout = Timeout1

        ReturnCd = 1

        ' タイムアウト時間未指定の場合パラメータファイルから取得
        If maxTimeout = 0 Then
            maxTimeout = ClassBase.m_option_timeout
        End If
        If Timeout2 = 0 Then
            Timeout2 = ClassBase.m_option_timeout * 0.5
        End If

        ' READYSTATEがcompleteになるのを待つ
        ' ActiveXオブジェクトが破棄された場合の対応
        Dim source As Object = view2.CoreWebView2.Source

        Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

        If source <> view2.CoreWebView2.Source Then Await Task.Run(Sub()
                                                                       Dim obj As Object


                                                                   End Sub)

        ' 0.5秒待つ
        System.Threading.Thread.Sleep(500)

        Dim beginTest As Long

        beginTest = timeGetTime()

        If Selector = "" Then Exit Function

NextTest:

        ' querySelector yields null when nothing matches, and its JSON result is then the text
        ' null, which is what the loop checks for.
        Dim txt As String = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('" & Selector & "');e.outerHTML;")

        If txt <> "null" Then
            ReturnCd = 1
        Else
            ' tm holds the elapsed time of the latest failed check in module state.
            tm = timeGetTime() - beginTest
            If (timeGetTime() - beginTest) > Timeout2 Then
                ReturnCd = 8
            Else
                GoTo NextTest
            End If
        End If

    End Function

    ''' <summary>
    ''' ミリ秒単位でスリープする
    ''' </summary>
    ''' <param name="ms">スリープ時間</param>
    ''' <returns></returns>
    Public Async Function Sleep(ByVal ms As Integer) As Task
        ' Task.Delay frees the thread while waiting, unlike the Thread.Sleep pauses elsewhere in
        ' this module.
        Await Task.Delay(ms)
    End Function


    ''' <summary>
    ''' JSイベントからCamping Mangerを起動する
    ''' </summary>
    ''' <param name="querySelector">呼び出し元JSのquerySelector(クラスを指定の場合は'.***'でセレクト)</param>
    ''' <returns></returns>
    Public Async Function QueryDispatch(querySelector As String, Optional ByVal aWait_ms As Integer = 20000) As Task

        ' querySelector and Dispatch are joined into one script with no separator, so together
        ' they must form valid script.
        Await view2.CoreWebView2.ExecuteScriptAsync(querySelector & Dispatch)

        ' Camping Managerを待機する
        Await EdgeComplete()

        ' 新しい画面の表示を待機する
        Await Sleep(aWait_ms)

    End Function


    ''' <summary>
    ''' JSイベントからCamping Mangerを起動する
    ''' </summary>
    ''' <param name="tag">イベント発生タグ名(A,DIV,SPAN等)</param>
    ''' <param name="txt">イベント発生タグのテキスト</param>
    ''' <returns></returns>
    Public Async Function DispatchByText(tag As String, txt As String, Optional ByVal n As Integer = 1) As Task

        ' Under Option Compare Text this also matches "A", so anchors of either case go through
        ' DispatchByTextA.
        If tag = "a" Then
            Await DispatchByTextA(txt, n)
            Exit Function
        End If

        stat = 0

        Dim sb As New StringBuilder

        sb.AppendLine("sw=0;no=0;i=0")
        sb.AppendLine("for (i = 0; i < document.getElementsByTagName('" & tag & "').length; i++)")
        sb.AppendLine("{")
        sb.AppendLine("    e=document.getElementsByTagName('" & tag & "')[i];")
        ' JsonConvert.ToString escapes quotes and backslashes in txt, so any text can be matched
        ' exactly against innerText.
        sb.AppendLine("    if(e.innerText==" & JsonConvert.ToString(txt) & ") {")
        sb.AppendLine("        no=no+1;")
        ' n is compared with loose equality against its string form, so n=2 stops the loop at the
        ' second element whose text equals txt.
        sb.AppendLine("        if(no=='" & n & "') {")
        sb.AppendLine("            sw=1;")
        sb.AppendLine("            break;")
        sb.AppendLine("        }")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        sb.AppendLine("if ( sw==1 )")
        sb.AppendLine("{")
        ' Dispatch runs only when the nth match exists, and e still holds that element at that
        ' point.
        sb.AppendLine(Dispatch)
        sb.AppendLine("}")
        sb.AppendLine("sw;")

        Dim r As String

        ' The final expression sw becomes the script result, returned as JSON 1 or 0, which CInt
        ' turns into stat.
        r = Await view2.ExecuteScriptAsync(sb.ToString)

        stat = CInt(r)

    End Function

    Public Async Function QueryClick(querySelector As String, Optional ByVal aWait_ms As Integer = 20000) As Task
        ' Clicks the selected element, then calls EdgeComplete without a keyword, which gives only
        ' the half-second pause.
        Await view2.CoreWebView2.ExecuteScriptAsync(querySelector & ".click()")

        ' ブラウザ完了待ち
        Await EdgeComplete()

    End Function


    ''' <summary>
    ''' JSイベントからCamping Mangerを起動する
    ''' </summary>
    ''' <param name="txt">イベント発生タグのテキスト</param>
    ''' <returns></returns>
    Public Async Function DispatchByTextA(txt As String, Optional ByVal n As Integer = 1) As Task

        Dim tag As String

        tag = "a"

        stat = 0

        Dim retryCount As Integer = 0

retry:

        Dim href As String
        Dim sb As New StringBuilder

        sb.AppendLine("sw=0;no=0;i=0;href=""""")
        sb.AppendLine("for (i = 0; i < document.getElementsByTagName('" & tag & "').length; i++)")
        sb.AppendLine("{")
        sb.AppendLine("    e=document.getElementsByTagName('" & tag & "')[i];")
        ' txt is written as a script string literal and compared exactly with innerText.
        sb.AppendLine("    if(e.innerText==" & JsonConvert.ToString(txt) & ") {")
        sb.AppendLine("        no=no+1;")
        sb.AppendLine("        if(no=='" & n & "') {")
        ' e.href gives an empty string for an anchor without an href, so that anchor counts as not
        ' found and Dispatch does not run.
        sb.AppendLine("            href=e.href;")
        sb.AppendLine("            break;")
        sb.AppendLine("        }")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        sb.AppendLine("if ( href!==""" & """ )")
        sb.AppendLine("{")
        sb.AppendLine(Dispatch)
        sb.AppendLine("}")
        sb.AppendLine("href;")

        href = Await view2.ExecuteScriptAsync(sb.ToString)

        ' An empty href comes back JSON-encoded as two quote characters, and removing them leaves
        ' an empty string when there is no match.
        If Replace(href, """" & """", "") <> "" Then
            stat = 1
        Else
            System.Threading.Thread.Sleep(500)
            retryCount = retryCount + 1
            ' retryCount reaches 11 after ten retries, so there are at most 11 attempts with 500
            ' ms blocking pauses between them. If every attempt fails, stat stays 0.
            If retryCount <= 10 Then
                GoTo retry
            End If
        End If
    End Function


End Module
