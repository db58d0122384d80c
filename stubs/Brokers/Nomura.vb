' Part of the brokers stand-in (see Program.vb): the pages of Nomura that the jobs walk through.
Public Class Nomura
    Inherits Broker

    Public Sub New(data As JsonNode)
        MyBase.New(data, "hometrade.nomura.co.jp")
    End Sub

    Public Overrides Function Serve(ctx As HttpContext) As Task
        Return NotFound(ctx)
    End Function
End Class
