Option Compare Text
Option Strict Off
Option Explicit On

' The jobs that each broker class declares with Implements.

Public Interface IClassSbiE
    Function LoginT() As Task
    Function logoutT() As Task
End Interface

Public Interface IClassMonexE
    Function OrderIPOPOT(a区分 As Object, aCode As Object, a株数 As Object, avalue As Object, aIPOPoint As Object, a電話番号 As Object) As Task
    Function GetIPOPOInfoT(a区分 As String) As Task
    Function GetIPOPOSubscribeStatusT(a区分 As String) As Task
End Interface

Public Interface IClassNomuraE
    Function OrderAllCancelIPOPOT(a区分 As String) As Task
End Interface

Public Interface IClassMizuhoE
End Interface

Public Interface IClassKabucomE2
End Interface

''' <summary>One offering of the SBI status list, as the status script returns it.</summary>
Public Class StockEntry
    Public Property code As String
    Public Property texts As List(Of String)
    Public Property subscribeText As String
    Public Property lotteryText As String
    Public Property purchaseText As String
    Public Property purchaseIntentText As String
End Class

''' <summary>One offering of the Mizuho status list, as the status script returns it.</summary>
Public Class IpoItem
    Public Property code As String
    Public Property status As String
End Class
