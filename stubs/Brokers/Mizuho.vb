' Part of the brokers stand-in (see Program.vb): the pages of Mizuho that the jobs walk through.
Public Class Mizuho
    Inherits Broker

    Public Sub New(data As JsonNode)
        MyBase.New(data, "mnc.mizuho-sc.com")
    End Sub

    Public Overrides Function Serve(ctx As HttpContext) As Task
        Return NotFound(ctx)
    End Function
End Class
