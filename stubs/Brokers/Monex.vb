' Part of the brokers stand-in (see Program.vb): the pages of Monex that the jobs walk through.
Public Class Monex
    Inherits Broker

    Public Sub New(data As JsonNode)
        MyBase.New(data, "mst.monex.co.jp", "mxp3.monex.co.jp")
    End Sub

    Public Overrides Function Serve(ctx As HttpContext) As Task
        Return NotFound(ctx)
    End Function
End Class
