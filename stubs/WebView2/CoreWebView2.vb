' Part of the stand-in for the Microsoft.Web.WebView2 package (see WebView2.vb): the browser page of one
' control, driven over the DevTools protocol. Only the members that ralvoBex calls.
Namespace Microsoft.Web.WebView2.Core

    ''' <summary>The browser environment. ralvoBex always takes the default one.</summary>
    Public Class CoreWebView2Environment
    End Class

    Public Class CoreWebView2
        Private ReadOnly devTools As DevTools
        Private ReadOnly targetId As String
        Private ReadOnly sessionId As String

        Friend Sub New(devTools As DevTools, targetId As String, sessionId As String)
            Me.devTools = devTools
            Me.targetId = targetId
            Me.sessionId = sessionId
        End Sub

        ''' <summary>The URL of the page now shown.</summary>
        Public ReadOnly Property Source As String
            Get
                Return TargetInfo("url")
            End Get
        End Property

        Public ReadOnly Property DocumentTitle As String
            Get
                Return TargetInfo("title")
            End Get
        End Property

        Private Function TargetInfo(field As String) As String
            Return devTools.Send("Target.getTargetInfo", New JObject From {{"targetId", targetId}})("targetInfo")(field).ToString()
        End Function

        ''' <summary>Starts loading the page; it returns once the browser has the answer's first bytes.</summary>
        Public Sub Navigate(uri As String)
            devTools.Send("Page.navigate", New JObject From {{"url", uri}}, sessionId)
        End Sub

        ''' <summary>
        ''' Runs a script in the page and returns the JSON text of its last value, as WebView2 does: every
        ''' "&lt;" in a string as \u003C, other characters as they are, and null for undefined or a script
        ''' that throws.
        ''' </summary>
        Public Async Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Dim answer As JObject
            Try
                answer = Await devTools.SendAsync("Runtime.evaluate", New JObject From {{"expression", javaScript}, {"returnByValue", True}}, sessionId).ConfigureAwait(False)
            Catch ex As InvalidOperationException
                Return "null"
            End Try
            Dim value As JToken = answer("result")("value")
            If answer("exceptionDetails") IsNot Nothing OrElse value Is Nothing Then Return "null"
            Return value.ToString(Newtonsoft.Json.Formatting.None).Replace("<", "\u003C")
        End Function

        Public Async Function CallDevToolsProtocolMethodAsync(methodName As String, parametersAsJson As String) As Task(Of String)
            Dim answer As JObject = Await devTools.SendAsync(methodName, DevTools.Parse(parametersAsJson), sessionId).ConfigureAwait(False)
            Return answer.ToString(Newtonsoft.Json.Formatting.None)
        End Function

        Public Sub [Stop]()
            devTools.Send("Page.stopLoading", Nothing, sessionId)
        End Sub

        Public Sub GoBack()
            Dim history As JObject = devTools.Send("Page.getNavigationHistory", Nothing, sessionId)
            Dim current As Integer = CInt(history("currentIndex"))
            If current > 0 Then devTools.Send("Page.navigateToHistoryEntry", New JObject From {{"entryId", history("entries")(current - 1)("id")}}, sessionId)
        End Sub
    End Class

End Namespace
