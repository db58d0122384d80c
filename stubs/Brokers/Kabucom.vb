' Part of the brokers stand-in (see Program.vb): the pages of Kabucom that the jobs walk through.
Public Class Kabucom
    Inherits Broker

    Public Sub New(data As JsonNode)
        MyBase.New(data, "*.kabu.co.jp")
    End Sub

    Public Overrides Function Serve(ctx As HttpContext) As Task
        Return NotFound(ctx)
    End Function
End Class
