' Part of the brokers stand-in (see Program.vb): the pages of Sbi that the jobs walk through.
Public Class Sbi
    Inherits Broker

    Public Sub New(data As JsonNode)
        MyBase.New(data, "login.sbisec.co.jp", "*.sbisec.co.jp")
    End Sub

    Public Overrides Function Serve(ctx As HttpContext) As Task
        Return NotFound(ctx)
    End Function
End Class
