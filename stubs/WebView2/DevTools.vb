' Part of the stand-in for the Microsoft.Web.WebView2 package (see WebView2.vb): one connection to a
' Chromium browser over the DevTools protocol, on System.Net.WebSockets.ClientWebSocket.
Imports System.Collections.Concurrent
Imports System.Threading

Namespace Microsoft.Web.WebView2.Core

    Friend Class DevTools
        Private ReadOnly socket As New ClientWebSocket()
        Private ReadOnly sending As New SemaphoreSlim(1)
        Private ReadOnly pending As New ConcurrentDictionary(Of Integer, TaskCompletionSource(Of JObject))
        Private lastId As Integer

        Public Async Function ConnectAsync(url As String) As Task
            Await socket.ConnectAsync(New Uri(url), CancellationToken.None).ConfigureAwait(False)
            Dim loopTask As Task = Task.Run(AddressOf ReceiveLoop)
        End Function

        ''' <summary>Sends one command and returns its result; a protocol error is thrown.</summary>
        Public Async Function SendAsync(method As String, Optional params As JObject = Nothing, Optional sessionId As String = Nothing) As Task(Of JObject)
            Dim id As Integer = Interlocked.Increment(lastId)
            Dim reply As New TaskCompletionSource(Of JObject)(TaskCreationOptions.RunContinuationsAsynchronously)
            pending(id) = reply
            Dim message As New JObject From {{"id", id}, {"method", method}, {"params", If(params, New JObject())}}
            If sessionId IsNot Nothing Then message("sessionId") = sessionId
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(message.ToString(Newtonsoft.Json.Formatting.None))
            Await sending.WaitAsync().ConfigureAwait(False)
            Try
                Await socket.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, CancellationToken.None).ConfigureAwait(False)
            Finally
                sending.Release()
            End Try
            Dim answer As JObject = Await reply.Task.ConfigureAwait(False)
            If answer("error") IsNot Nothing Then Throw New InvalidOperationException(method & ": " & answer("error")("message").ToString())
            Return CType(answer("result"), JObject)
        End Function

        Public Function Send(method As String, Optional params As JObject = Nothing, Optional sessionId As String = Nothing) As JObject
            Return SendAsync(method, params, sessionId).GetAwaiter().GetResult()
        End Function

        Private Async Function ReceiveLoop() As Task
            Dim buffer(65535) As Byte
            Try
                Do
                    Using text As New MemoryStream()
                        Dim part As WebSocketReceiveResult
                        Do
                            part = Await socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).ConfigureAwait(False)
                            If part.MessageType = WebSocketMessageType.Close Then Exit Try
                            text.Write(buffer, 0, part.Count)
                        Loop Until part.EndOfMessage
                        Dim message As JObject = Parse(Encoding.UTF8.GetString(text.ToArray()))
                        Dim reply As TaskCompletionSource(Of JObject) = Nothing
                        ' Messages without an id (the protocol's events) are dropped here, so no
                        ' DevTools event ever reaches a caller of this stub, unlike WebView2,
                        ' whose CoreWebView2.GetDevToolsProtocolEventReceiver delivers them to
                        ' subscribers.
                        If message("id") IsNot Nothing AndAlso pending.TryRemove(CInt(message("id")), reply) Then reply.SetResult(message)
                    End Using
                Loop
            Catch ex As Exception
            End Try
            For Each id As Integer In pending.Keys
                Dim reply As TaskCompletionSource(Of JObject) = Nothing
                If pending.TryRemove(id, reply) Then reply.TrySetException(New ObjectDisposedException("the browser has ended"))
            Next
        End Function

        ''' <summary>Reads JSON as it is: text that looks like a date stays text.</summary>
        Public Shared Function Parse(json As String) As JObject
            Using reader As New Newtonsoft.Json.JsonTextReader(New StringReader(json)) With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None}
                Return JObject.Load(reader)
            End Using
        End Function

        Public Sub Close()
            socket.Abort()
        End Sub
    End Class

End Namespace
