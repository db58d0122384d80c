' Reads the text of the page element error_display from the WebView2 control; if it has any, sets
' result to -1 and stores the cleaned text in errmess, otherwise clears errmess.
Option Compare Text

Imports System.Threading.Tasks
Imports Microsoft.Web.WebView2.Core

Partial Public Class ClassNomuraE : Inherits ClassBase : Implements IClassNomuraE

    'WebTagエラー表示
    Public Async Function Check_ErrorDisplay() As Task
        ' ExecuteScriptAsync returns the value JSON-encoded, so text arrives in double quotes with
        ' line breaks and tabs as literal \n and \t.
        txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementById(" & Chr(39) & "error_display" & Chr(39) & ");e.innerText;")

        ' Quotes are stripped only for this test, so an empty element (returned as "") counts as
        ' no error.
        If Replace$(txt, Chr(34), "") <> "" Then
            result = -1
            txt = Replace$(txt, "\t", "")
            txt = Replace$(txt, "\n", "")
            txt = Replace$(txt, Chr(34), "")
            errmess = txt
        Else
            errmess = ""
        End If
    End Function

    Private Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr

End Class
