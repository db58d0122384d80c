' Stand-in for the Internet Explorer automation library (Interop.SHDocVw, "Microsoft Internet Controls"),
' which exists only on Windows. Only the member that ModuleUnion.Browser.vb names is here, so that it compiles;
' no job reaches the Internet Explorer helpers.
Namespace SHDocVw

    Public Class InternetExplorer
        ''' <summary>The window handle of the browser window; there is no such window here.</summary>
        Public Property HWND As Integer
    End Class

End Namespace
