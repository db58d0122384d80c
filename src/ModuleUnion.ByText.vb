' Finds elements in the page shown by view2 by their text or markup and either reports on them or
' clicks them, each method building a script and running it through ExecuteScriptAsync. Results go
' back through module state rather than return values: PUrl gets a link address, TagNo an element
' index, and stat is reset to 0 at the start of four methods, becoming 1 only when a Dispatch
' method fires a click. Callers must await a method before reading those fields. Option Compare
' Text makes every Like test here case-insensitive.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Collections.Concurrent
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Drawing.Imaging
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks
Imports System.Net.Http
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft

Partial Module ModuleUnion

    ''' <summary>
    ''' Callback signatures for window enumeration: each receives a window handle and the caller's
    ''' lParam value.
    ''' </summary>
    Public Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Public Delegate Function EnumWindowsDelegate(ByVal hWnd As IntPtr, ByVal lparam As IntPtr) As Boolean

    ''' <summary>
    ''' Walks every element of the given tag, counting those whose visible text equals txt, and
    ''' stops at the nth; the script's final expression yields that element's href, or an empty
    ''' string when fewer than n match.
    ''' </summary>
    Public Async Function GetHrefByText(ByVal tag As String, ByVal txt As String, Optional ByVal n As Integer = 1) As Task
        Dim sb As StringBuilder
        Dim st As String

        stat = 0
        sb = New StringBuilder
        sb.AppendLine("sw=0;no=0;")
        sb.AppendLine("for (let i = 0; i < document.getElementsByTagName('" & tag & "').length; i++)")
        sb.AppendLine("{")
        sb.AppendLine("    e=document.getElementsByTagName('" & tag & "')[i];")
        ' This comparison runs in JavaScript, so unlike the VB Like it is exact and
        ' case-sensitive. txt is written as a script string literal.
        sb.AppendLine("    if(e.innerText==" & Json.JsonConvert.ToString(txt) & ") {")
        sb.AppendLine("        no=no+1;")
        ' no is a number and the literal is a string, so JavaScript's loose equality converts it;
        ' with n=2 the second exact match sets sw and breaks, while an n of 0 or less never
        ' matches.
        sb.AppendLine("        if(no=='" & n & "') {")
        sb.AppendLine("            sw=1;")
        sb.AppendLine("            break;")
        sb.AppendLine("        }")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        sb.AppendLine("sw==1 ? e.href : '';")
        st = Await view2.ExecuteScriptAsync(sb.ToString)
        ' The script result comes back quoted, so double quotes are stripped before storing; PUrl
        ' is empty when nothing matched.
        PUrl = Replace(st, Chr(34), "")
    End Function

    ''' <summary>
    ''' Tests each element's outerHTML against the Like pattern kw, fetching one element per script
    ''' call, and dispatches a click on the nth match.
    ''' </summary>
    Public Async Function DispatchByHTML(ByVal tag As String, ByVal kw As String, Optional ByVal n As Integer = 1) As Task
        Dim c As Integer
        Dim i As Integer
        Dim x As Integer
        Dim st As String

        stat = 0
        c = 0
        ' Double quotes are removed from both the pattern and the fetched HTML, so a pattern
        ' should be written without them.
        kw = Replace(kw, Chr(34), "")
        st = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & tag & "').length;")
        i = CInt(st)
        If 0 < i Then
            For x = 1 To i
                st = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & tag & "')[" & Trim(CStr(x - 1)) & "].outerHTML;")
                If Replace(ConvHTML(st), Chr(34), "") Like kw Then
                    c = c + 1
                    If c = n Then
                        Exit For
                    End If
                End If
            Next
        End If
        ' Exit For leaves x on the matching element, counted from 1; a full loop leaves x at i+1
        ' and an empty page leaves x at 0, and both fail this test. With five elements and the
        ' second match at x=3, index 2 is clicked.
        If 0 < x AndAlso x < i + 1 Then
            ' A synthetic click event that does not bubble but can be cancelled, dispatched
            ' directly on the element.
            Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('" & tag & "')[" & Trim(CStr(x - 1)) & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            stat = 1
        End If
    End Function

    ''' <summary>
    ''' Same search as GetHrefByText, but i is declared without let so it survives the loop; the
    ''' if/else is the script's completion value, giving the zero-based index of the nth match or 0,
    ''' which is stored in TagNo.
    ''' </summary>
    Public Async Function FindTagByText(ByVal tag As String, ByVal txt As String, Optional ByVal n As Integer = 1) As Task
        Dim sb As StringBuilder

        stat = 0
        sb = New StringBuilder
        sb.AppendLine("sw=0;no=0;")
        sb.AppendLine("for (i = 0; i < document.getElementsByTagName('" & tag & "').length; i++)")
        sb.AppendLine("{")
        sb.AppendLine("    e=document.getElementsByTagName('" & tag & "')[i];")
        sb.AppendLine("    if(e.innerText==" & Json.JsonConvert.ToString(txt) & ") {")
        sb.AppendLine("        no=no+1;")
        sb.AppendLine("        if(no=='" & n & "') {")
        sb.AppendLine("            sw=1;")
        sb.AppendLine("            break;")
        sb.AppendLine("        }")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        sb.AppendLine("if (sw == 0) {")
        sb.AppendLine(" 0;")
        sb.AppendLine("}else{")
        sb.AppendLine(" i;")
        sb.AppendLine("}")
        Dim st = Await view2.ExecuteScriptAsync(sb.ToString)
        TagNo = CInt(st)
    End Function

    ''' <summary>
    ''' Clicks the first element of the tag whose visible text equals txt, using the element's own
    ''' click(); stat is left unchanged.
    ''' </summary>
    Public Async Function ClickByText(ByVal tag As String, ByVal txt As String, Optional ByVal n As Integer = 0) As Task
        Dim sb As StringBuilder

        sb = New StringBuilder
        sb.AppendLine("for (let i = 0; i < document.getElementsByTagName('" & tag & "').length; i++)")
        sb.AppendLine("{")
        sb.AppendLine("    e=document.getElementsByTagName('" & tag & "')[i];")
        sb.AppendLine("    if(e.innerText=='" & txt & "') {")
        sb.AppendLine("        e.click();")
        sb.AppendLine("        break;")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        Await view2.ExecuteScriptAsync(sb.ToString)
    End Function

    ''' <summary>
    ''' Same flow and result rules as DispatchByHTML, but the pattern is tested against each
    ''' element's innerText.
    ''' </summary>
    Public Async Function DispatchByText1(ByVal tag As String, ByVal kw As String, Optional ByVal n As Integer = 1) As Task
        Dim c As Integer
        Dim i As Integer
        Dim x As Integer
        Dim st As String

        stat = 0
        c = 0
        kw = Replace(kw, Chr(34), "")
        st = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & tag & "').length;")
        i = CInt(st)
        If 0 < i Then
            For x = 1 To i
                ' Quote characters are stripped, but other JSON escapes such as \n for line breaks
                ' stay in the string the pattern sees.
                st = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & tag & "')[" & Trim(CStr(x - 1)) & "].innerText;")
                If (Replace(st, Chr(34), "")) Like kw Then
                    c = c + 1
                    If c = n Then
                        Exit For
                    End If
                End If
            Next
        End If
        If 0 < x AndAlso x < i + 1 Then
            Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('" & tag & "')[" & Trim(CStr(x - 1)) & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            stat = 1
        End If
    End Function

    ''' <summary>
    ''' document.links holds the anchor and area elements that have an href; the first whose text
    ''' equals txt is clicked and the loop ends.
    ''' </summary>
    Public Async Function Anchor_click_byText(ByVal txt As String) As Task
        Dim sb As StringBuilder

        sb = New StringBuilder
        sb.AppendLine("for (let i = 0; i < document.links.length; i++)")
        sb.AppendLine("{")
        sb.AppendLine("  str=document.links[i].innerText")
        sb.AppendLine("  if(str=='" & txt & "') {")
        sb.AppendLine("    document.links[i].click();")
        sb.AppendLine("    break;")
        sb.AppendLine("  }")
        sb.AppendLine("}")
        Await view2.ExecuteScriptAsync(sb.ToString)
    End Function

    ''' <summary>
    ''' Clicks the first input element whose name attribute equals nm; later inputs with the same
    ''' name are ignored.
    ''' </summary>
    Public Async Function Input_click_byName(ByVal nm As String) As Task
        Dim sb As StringBuilder

        sb = New StringBuilder
        sb.AppendLine("var str = '';")
        sb.AppendLine("for (let i = 0; i < document.getElementsByTagName('input').length; i++)")
        sb.AppendLine("{")
        sb.AppendLine("    if(document.getElementsByTagName('input')[i].name=='" & nm & "') {")
        sb.AppendLine("      document.getElementsByTagName('input')[i].click();")
        sb.AppendLine("      break;")
        sb.AppendLine("  }")
        sb.AppendLine("}")
        Await view2.ExecuteScriptAsync(sb.ToString)
    End Function


End Module
