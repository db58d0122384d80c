Option Compare Text
Option Strict Off
Option Explicit On

''' <summary>
''' What every broker class has: the inputs the host sets, the outputs it reads once FinishSW (jobs) or
''' FinishSWL (LoginT, logoutT) is 1, and the window of each account.
''' </summary>
Public Class ClassBase
    ' Inputs. m_userid and m_pass both "PASSKEY" select passkey login.
    Public m_userid As String = ""
    Public m_pass As String = ""
    Public m_meigi As String = ""
    Public m_pin As String = ""
    Public m_isAccount As Boolean
    Public m_option_Testmode As Boolean
    ' Milliseconds, for every broker object.
    Public Shared m_option_sleep As Integer = 1000
    Public Shared m_option_timeout As Integer = 30000

    ' Outputs.
    Public result As Integer
    Public mess As String = ""
    Public errmess As String = ""
    Public Plist As String = ""
    Public FinishSW As Integer
    Public FinishSWL As Integer
    Public FinishEdgeEnvResult As Integer
    Public m_Genbutsu_Url As String = ""
    Public m_Shinyou_Url As String = ""

    ' Scratch of the jobs.
    Public html As String = ""
    Public txt As String = ""
    Public ret As Integer
    Public js As New StringBuilder
    ' The keyword that EdgeComplete(確認文, 0, 0) waits for; "" only waits a moment.
    Public 確認文 As String = ""

    ''' <summary>The status of the last step; the same value that EdgeComplete sets.</summary>
    Public Property ReturnCd As Integer
        Get
            Return ModuleUnion.ReturnCd
        End Get
        Set(value As Integer)
            ModuleUnion.ReturnCd = value
        End Set
    End Property

    ' One window per account: Accounts(i) is the key of Windows(i). logoutT blanks a key and leaves
    ' the slot, so that the other indexes stay put.
    Public Shared Accounts As New List(Of String)
    Private Shared ReadOnly Windows As New List(Of Form)
    Public account As String = ""

    ''' <summary>
    ''' Selects the window of this account, or makes a new one with its browser control, and shows it.
    ''' True for a new window, whose control the caller then starts with InitializeAsync.
    ''' </summary>
    Public Function AssignForm(company As String, userid As String, pass As String, meigi As String, obj As ClassBase) As Boolean
        obj.account = company & "/" & userid
        Dim i As Integer = Accounts.IndexOf(obj.account)
        AssignForm = i < 0 OrElse Windows(i).IsDisposed
        If AssignForm Then
            Dim window As New Form With {.Text = company & " " & meigi, .Width = 1024, .Height = 768}
            window.Controls.Add(New WebView2 With {.Dock = DockStyle.Fill})
            If i < 0 Then
                Accounts.Add(obj.account)
                Windows.Add(window)
                i = Windows.Count - 1
            Else
                Windows(i) = window
            End If
        End If
        ModuleUnion.Form = Windows(i)
        view2 = CType(Windows(i).Controls(0), WebView2)
        ModuleUnion.Form.Show()
    End Function

    ''' <summary>Hides the window before a login retry; the retry goes on with the same browser.</summary>
    Public Sub Close()
        ModuleUnion.Form.Hide()
    End Sub

    Public Sub DebugPrint(msg As String, Optional fname As String = "")
        ModuleUnion.DebugPrint(msg, fname)
    End Sub
End Class
