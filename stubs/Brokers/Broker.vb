' Part of the brokers stand-in (see Program.vb): what every broker's site has. Its accounts and offerings
' (brokers.json), the applications each account makes, the login sessions (by password or by the
' passkey of the account that brokers.json marks), and the plain pages.
Public Class Application
    Public Property Code As String
    Public Property Shares As Integer
    ' 0 for a strike-price (成行) application.
    Public Property Price As Integer
    Public Property Points As Integer
End Class

Public MustInherit Class Broker
    Protected ReadOnly Data As JsonNode
    Private ReadOnly hosts As String()
    ' Session id (the "session" cookie) → user.
    Private ReadOnly sessions As New Dictionary(Of String, String)
    ' User → the applications of that account, in the order they were made.
    Private ReadOnly applied As New Dictionary(Of String, List(Of Application))

    ''' <param name="hosts">Host names; "*.example.jp" serves every host under example.jp.</param>
    Protected Sub New(data As JsonNode, ParamArray hosts As String())
        Me.Data = data
        Me.hosts = hosts
    End Sub

    Public Function Serves(host As String) As Boolean
        Return hosts.Any(Function(h) host = h OrElse (h.StartsWith("*.") AndAlso host.EndsWith(h.Substring(1))))
    End Function

    ''' <summary>Answers one request to this broker's hosts.</summary>
    Public MustOverride Function Serve(ctx As HttpContext) As Task

    ' ---- accounts and offerings (brokers.json) ----

    ''' <summary>The account with this user name, or Nothing.</summary>
    Protected Function Account(user As String) As JsonNode
        Return Data("accounts").AsArray().FirstOrDefault(Function(a) CStr(a("user")) = user)
    End Function

    Protected Function Offerings() As IEnumerable(Of JsonNode)
        Return Data("offerings").AsArray()
    End Function

    ''' <summary>The offering with this code, or Nothing.</summary>
    Protected Function Offering(code As String) As JsonNode
        Return Offerings().FirstOrDefault(Function(o) CStr(o("code")) = code)
    End Function

    ''' <summary>The lottery outcome of this account for this offering ("当選", "落選", …), or "" while it is not drawn.</summary>
    Protected Function Lottery(user As String, code As String) As String
        Dim outcome As JsonNode = Offering(code)?("lottery")?(user)
        Return If(outcome Is Nothing, "", CStr(outcome))
    End Function

    ' ---- applications ----

    Protected Function Applications(user As String) As List(Of Application)
        SyncLock applied
            If Not applied.ContainsKey(user) Then applied(user) = New List(Of Application)
            Return applied(user)
        End SyncLock
    End Function

    Protected Function Application(user As String, code As String) As Application
        Return Applications(user).FirstOrDefault(Function(a) a.Code = code)
    End Function

    ' ---- sessions ----

    ''' <summary>The user of this request's session, or Nothing when it is not logged in.</summary>
    Protected Function CurrentUser(ctx As HttpContext) As String
        Dim id As String = ctx.Request.Cookies("session")
        SyncLock sessions
            Return If(id IsNot Nothing AndAlso sessions.ContainsKey(id), sessions(id), Nothing)
        End SyncLock
    End Function

    Protected Sub StartSession(ctx As HttpContext, user As String)
        Dim id As String = Guid.NewGuid().ToString("N")
        SyncLock sessions
            sessions(id) = user
        End SyncLock
        ctx.Response.Cookies.Append("session", id)
    End Sub

    Protected Sub EndSession(ctx As HttpContext)
        Dim id As String = ctx.Request.Cookies("session")
        SyncLock sessions
            If id IsNot Nothing Then sessions.Remove(id)
        End SyncLock
        ctx.Response.Cookies.Delete("session")
    End Sub

    ''' <summary>
    ''' The passkey button of a login page: a form of its own that posts to action, where the broker starts
    ''' the session of PasskeyHolder. Pressing it stands for the person confirming with the passkey.
    ''' </summary>
    Protected Shared Function PasskeyButton(id As String, action As String) As String
        Return $"<form method=""post"" action=""{action}""><button type=""submit"" id=""{id}"">パスキーでログイン</button></form>"
    End Function

    ''' <summary>The user of the account that brokers.json marks as the passkey's holder ("passkey": true).</summary>
    Protected Function PasskeyHolder() As String
        Return CStr(Data("accounts").AsArray().First(Function(a) a("passkey") IsNot Nothing)("user"))
    End Function

    ''' <summary>{"sessions": [users logged in], "applications": {user: [application, …]}}</summary>
    Public Function WriteState(ctx As HttpContext) As Task
        Dim state As New JsonObject
        SyncLock sessions
            state("sessions") = New JsonArray(sessions.Values.Distinct().Select(Function(u) JsonValue.Create(u)).ToArray())
        End SyncLock
        SyncLock applied
            state("applications") = System.Text.Json.JsonSerializer.SerializeToNode(applied)
        End SyncLock
        ctx.Response.ContentType = "application/json"
        Return ctx.Response.WriteAsync(state.ToJsonString())
    End Function

    ' ---- pages ----

    ''' <summary>Writes an HTML page with this title and body markup.</summary>
    Protected Shared Function Page(ctx As HttpContext, title As String, body As String) As Task
        ctx.Response.ContentType = "text/html; charset=utf-8"
        Return ctx.Response.WriteAsync("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>" & Esc(title) & "</title></head><body>" & body & "</body></html>")
    End Function

    Protected Shared Function Redirect(ctx As HttpContext, url As String) As Task
        ctx.Response.Redirect(url)
        Return Task.CompletedTask
    End Function

    Protected Shared Function NotFound(ctx As HttpContext) As Task
        ctx.Response.StatusCode = 404
        Return Page(ctx, "Not Found", "<h1>Not Found</h1>")
    End Function

    ''' <summary>The posted form fields, or the query for a GET.</summary>
    Protected Shared Async Function Fields(ctx As HttpContext) As Task(Of Dictionary(Of String, String))
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair In ctx.Request.Query
            values(pair.Key) = pair.Value.ToString()
        Next
        If ctx.Request.HasFormContentType Then
            For Each pair In Await ctx.Request.ReadFormAsync()
                values(pair.Key) = pair.Value.ToString()
            Next
        End If
        Return values
    End Function

    Protected Shared Function Esc(text As String) As String
        Return WebUtility.HtmlEncode(text)
    End Function
End Class
