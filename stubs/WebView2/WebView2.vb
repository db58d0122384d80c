' Stand-in for the Microsoft.Web.WebView2 package, whose browser runtime exists only on Windows. The
' control starts Debian's Chromium headless, with its own user-data folder and the words of the
' environment variable WEBVIEW2_ADDITIONAL_BROWSER_ARGUMENTS (which the real runtime reads too), and
' drives its page over the DevTools protocol. Disposing the control ends its browser.
Imports System.Text.RegularExpressions

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits System.Windows.Forms.Control

        Private Shared ReadOnly running As New List(Of WebView2)
        Private browser As Process
        Private userDataFolder As String
        Private devTools As DevTools
        Private starting As Task

        Shared Sub New()
            ' A browser must not outlive the program that started it.
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub()
                                                                For Each view As WebView2 In running.ToArray()
                                                                    view.EndBrowser()
                                                                Next
                                                            End Sub
        End Sub

        ''' <summary>Nothing until EnsureCoreWebView2Async has finished.</summary>
        Public ReadOnly Property CoreWebView2 As CoreWebView2

        Public Function EnsureCoreWebView2Async(Optional environment As CoreWebView2Environment = Nothing) As Task
            If starting Is Nothing Then starting = StartBrowserAsync()
            Return starting
        End Function

        Private Async Function StartBrowserAsync() As Task
            userDataFolder = Path.Combine(Path.GetTempPath(), "webview2-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(userDataFolder)
            Dim words As New List(Of String) From {"--headless", "--no-sandbox", "--disable-gpu", "--no-first-run",
                "--disable-background-networking", "--disable-component-update", "--disable-sync",
                "--remote-debugging-port=0", "--user-data-dir=" & userDataFolder}
            ' Each word begins with "-": "--host-resolver-rules=MAP * 127.0.0.1 --x" is two words.
            Dim additional As String = If(Environment.GetEnvironmentVariable("WEBVIEW2_ADDITIONAL_BROWSER_ARGUMENTS"), "").Trim()
            If additional <> "" Then words.AddRange(Regex.Split(additional, "\s+(?=-)"))
            Dim start As New ProcessStartInfo("chromium", String.Join(" ", words.Select(Function(w) """" & w & """")) & " about:blank") With {
                .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
            browser = Process.Start(start)
            browser.BeginErrorReadLine()
            browser.BeginOutputReadLine()
            SyncLock running
                running.Add(Me)
            End SyncLock

            ' Chromium writes its port and the browser's DevTools path into this file once it listens.
            Dim portFile As String = Path.Combine(userDataFolder, "DevToolsActivePort")
            Dim lines As String() = {}
            Do While lines.Length < 2
                If browser.HasExited Then Throw New InvalidOperationException("chromium ended at start")
                Await Task.Delay(100).ConfigureAwait(False)
                If File.Exists(portFile) Then lines = File.ReadAllLines(portFile)
            Loop
            devTools = New DevTools()
            Await devTools.ConnectAsync("ws://127.0.0.1:" & lines(0) & lines(1)).ConfigureAwait(False)
            Dim target As JObject = Await devTools.SendAsync("Target.createTarget", New JObject From {{"url", "about:blank"}}).ConfigureAwait(False)
            Dim targetId As String = target("targetId").ToString()
            Dim session As JObject = Await devTools.SendAsync("Target.attachToTarget", New JObject From {{"targetId", targetId}, {"flatten", True}}).ConfigureAwait(False)
            _CoreWebView2 = New CoreWebView2(devTools, targetId, session("sessionId").ToString())
        End Function

        ''' <summary>Throws InvalidOperationException before the browser is ready, as WebView2 does.</summary>
        Public Function ExecuteScriptAsync(script As String) As Task(Of String)
            If CoreWebView2 Is Nothing Then Throw New InvalidOperationException("CoreWebView2 is not initialized")
            Return CoreWebView2.ExecuteScriptAsync(script)
        End Function

        Public Sub [Stop]()
            CoreWebView2?.Stop()
        End Sub

        Public Sub GoBack()
            CoreWebView2?.GoBack()
        End Sub

        Private Sub EndBrowser()
            SyncLock running
                running.Remove(Me)
            End SyncLock
            devTools?.Close()
            Try
                If browser IsNot Nothing AndAlso Not browser.HasExited Then
                    browser.Kill()
                    browser.WaitForExit(5000)
                End If
                If userDataFolder IsNot Nothing Then Directory.Delete(userDataFolder, True)
            Catch ex As Exception
                ' A folder a dying renderer still writes to is left to the temporary folder's cleaning.
            End Try
            browser = Nothing
            userDataFolder = Nothing
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            EndBrowser()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
