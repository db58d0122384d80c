' Drives an embedded WebView2 browser through the securities site to read the buying-power amount,
' and checks a page for a displayed error. GetBuyingPowerT reuses the current session when the
' visible page already looks logged in, and otherwise calls LoginT. It then clicks through the
' trading, account-management and buying-power pages by dispatching synthetic click events,
' waiting on EdgeComplete and m_option_sleep after each step. After every wait, a ReturnCd of 8 or
' 9 ends the run with a failure text in errmess. The amount is left in txt and copied to mess at
' the shared exit label, where FinishSW is set to 1.
Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices 'ClassInterfaceAttribute,COMVisibleAttribute,Marshal
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Threading.Tasks
Imports System
Partial Public Class ClassSBIPCE
    Inherits ClassBase
    Implements IClassSbiE

    Private Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr

    ''' <summary>
    ''' Reads the text of the first element with the red bold error classes. ExecuteScriptAsync
    ''' returns JSON, so quotes are stripped before comparing. Any result other than null is treated
    ''' as an error: result is set to 0 and the text is wrapped into errmess.
    ''' </summary>
    Public Async Function Check_ErrorDisplay() As Task Implements IClassSbiE.Check_ErrorDisplay
        Txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementsByClassName('fl01 fRed01 bold')[0];e.innerText;")
        If Replace(Me.txt, Chr(34), "") <> "null" Then
            result = 0
            Me.errmess = "失敗(" & Replace(Me.txt, Chr(34), "") & ")"
        Else
            Me.errmess = ""
        End If
    End Function

    Public Async Function GetBuyingPowerT() As Task Implements IClassSbiE.GetBuyingPowerT
        '	前処理
        Dim i As Integer
        Dim scriptResult As String
        Dim url As String
        Dim logined As Integer

        Me.txt = ""
        Try
            ' Everything below runs only if AssignForm returns True. Otherwise errmess is not
            ' touched, and the exit label leaves mess empty because txt was cleared above.
            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) = True Then

                Call Await InitializeAsync
                logined = 0
                ' The session is reused only when the form is visible, the body lacks the login
                ' prompt, the URL is on the site's host, and the last logged-in account is not
                ' different. If any test fails, logined stays 0 and LoginT runs.
                If Form.Visible Then
                    scriptResult = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    url = view2.CoreWebView2.Source
                    If InStr(scriptResult, "お客様サイトへログイン", CompareMethod.Text) = 0 And
                InStr(url, "sbisec.co.jp", CompareMethod.Text) > 0 And
                Not IsLastSbiProcessLoginAccountDifferent() Then
                        logined = 1
                    End If
                End If
                If logined = 1 Then
                    ' Clicks the parent of the image whose alt text names the trading menu, using
                    ' a synthetic mouse event rather than a native click.
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Call Await EdgeComplete("FOOTER02", 0, 0)
                    If Me.ReturnCd = 8 Then
                        Me.errmess = "失敗(取引 timeout)"
                        GoTo Exit_Function
                    ElseIf Me.ReturnCd = 9 Then
                        Me.errmess = "失敗(FOOTER02 見つからず)"
                        GoTo Exit_Function
                    End If
                    Call Await Sleep(m_option_sleep)
                    Dim Doc As String = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                    ' If the trading page lacks the order-entry text, the existing session is
                    ' treated as stale and the full login path below runs.
                    If InStr(Doc, "注文入力", CompareMethod.Text) = 0 Then
                        logined = 0
                    End If
                End If
                If logined = 0 Then
                    Call Await LoginT()
                    ' A ReturnCd of -1 from LoginT is treated the same as 8, as a login failure.
                    If Me.ReturnCd = 8 Or Me.ReturnCd = -1 Then
                        Me.errmess = "失敗(ログインエラー)"
                        GoTo Exit_Function
                    ElseIf Me.ReturnCd = 9 Then
                        Me.errmess = "失敗(IE TimeOut)"
                        GoTo Exit_Function
                    End If
                    Call Await Sleep(m_option_sleep)
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Call Await EdgeComplete("", 0, 0)
                    If Me.ReturnCd = 8 Then
                        Me.errmess = "失敗(取引 timeout)"
                        GoTo Exit_Function
                    ElseIf Me.ReturnCd = 9 Then
                        Me.errmess = "失敗(取引 見つからず)"
                        GoTo Exit_Function
                    End If
                    Call Await Sleep(m_option_sleep)
                End If
                mess = ""
                Me.errmess = ""
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""口座管理""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Call Await EdgeComplete("", 0, 0)
                If Me.ReturnCd = 8 Then
                    Me.errmess = "失敗(口座管理 timeout)"
                    GoTo Exit_Function
                ElseIf Me.ReturnCd = 9 Then
                    Me.errmess = "失敗(口座管理 見つからず)"
                    GoTo Exit_Function
                End If
                Call Await Sleep(m_option_sleep)
                Await view2.ExecuteScriptAsync("e=document.querySelector('area[alt=""買付余力""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Call Await EdgeComplete("", 0, 0)
                If Me.ReturnCd = 8 Then
                    Me.errmess = "失敗(買付余力 timeout)"
                    GoTo Exit_Function
                ElseIf Me.ReturnCd = 9 Then
                    Me.errmess = "失敗(買付余力 見つからず)"
                    GoTo Exit_Function
                End If
                Call Await Sleep(m_option_sleep)

                ' td_count is the JSON-encoded cell count, converted by CInt. With zero cells the
                ' loop does not run.
                Dim td_count As String = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td').length;")
                ' One script call is made per cell, stopping at the first match. If no cell
                ' matches, Me.txt stays empty.
                For i = 0 To CInt(td_count) - 1
                    With Me
                        scriptResult = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td')[" & i & "].innerText;")
                    End With
                    ' ExecuteScriptAsync returns a JSON string, so quotes are stripped before the
                    ' first five characters are matched against the label.
                    If Left(Replace(Trim(scriptResult), Chr(34), ""), 5) = "必要精算額" Then
                        With Me
                            ' The amount is read from the cell nine positions after the label: a
                            ' label at index 40 gives td[49].
                            .txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td')[" & i + 9 & "].innerText;")
                        End With
                        ' Removes the JSON quotes and the literal backslash-n escape sequences
                        ' left by the JSON encoding.
                        Me.txt = Replace(Replace(Me.txt, Chr(34), ""), "\n", "")
                        Exit For
                    End If
                Next i
                mess = Me.txt
            End If
        Catch ex As Exception
            DebugPrint("ClassSMBC::GetPositionList R:007", "Log.txt")
            mess = ""
            Me.errmess = "システムエラー(" & ex.Message & ")"
        End Try
' Every path, including early exits and caught exceptions, ends here and sets FinishSW to 1. Me.txt
' is cleared at the start and holds only the amount, so without one mess ends empty.
Exit_Function:
        Me.FinishSW = 1
        mess = Me.txt
    End Function
End Class
