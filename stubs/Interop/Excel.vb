' Stand-in for the Excel primary interop assembly (Microsoft.Office.Interop.Excel), which needs Excel on
' Windows. Only the members that ExcelOut in ModuleUnion.Browser.vb names are here, so that it compiles; no job
' reaches ExcelOut. CreateObject("Excel.Application") finds Application by its ProgId.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks(Me)
        Public Property ActiveWorkbook As Workbook
        Public Property Visible As Boolean

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property
    End Class

    Public Class Workbooks
        Private ReadOnly owner As Application

        Public Sub New(app As Application)
            owner = app
        End Sub

        Public Function Add() As Workbook
            owner.ActiveWorkbook = New Workbook()
            Return owner.ActiveWorkbook
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly sheet As New Worksheet()

        ' This workbook has one sheet, number 1.
        Public ReadOnly Property Worksheets(index As Integer) As Worksheet
            Get
                Return sheet
            End Get
        End Property
    End Class

    Public Class Worksheet
        Public ReadOnly Property Range(cell1 As String, cell2 As String) As Range
            Get
                Return New Range()
            End Get
        End Property
    End Class

    Public Class Range
        Public Property Value As Object
    End Class

End Namespace
