' Drives an embedded WebView2 browser through a securities site to read one buying-power amount
' into the shared fields mess and errmess. GetBuyingPowerT reuses the open session when the page
' shows no login prompt; otherwise it calls LoginT. It then clicks the 取引, 口座管理 and 買付余力 links,
' waiting on EdgeComplete and m_option_sleep after each click. It scans table cells for the 必要精算額
' label and takes the cell nine positions later as the amount. Option Compare Text makes the
' string comparisons here case-insensitive.
Option Compare Text

Imports System.Threading
Imports System.Web
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Accessibility
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices

Partial Public Class ClassSBIPCE
    Inherits ClassBase

    Public Async Function Check_ErrorDisplay() As Task
        txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementsByClassName('fl01 fRed01 bold')[0];e.innerText;")
        ' When the script yields JSON null, errmess is cleared. Any other value, stripped of its
        ' quotes, becomes the error text, and result is set to 0.
        If Replace(txt, Chr(34), "", , , vbTextCompare) <> "null" Then
            result = 0
            errmess = "失敗(" & Replace(txt, Chr(34), "", , , vbTextCompare) & ")"
        Else
            errmess = ""
        End If
    End Function

    Public Async Function GetBuyingPowerT() As Task
        txt = ""
        Try
            Dim scriptResult As String
            Dim url As String
            Dim logined As Integer
            ' When AssignForm returns False, InitializeAsync is skipped and the current browser is
            ' used as is.
            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) = False Then GoTo CheckSession
            Await InitializeAsync()
CheckSession:
            logined = 0
            ' The session counts as live only if all of these hold: the form is visible, the body
            ' lacks the login prompt text, the URL is on the expected domain, and
            ' IsLastSbiProcessLoginAccountDifferent returns False. Otherwise logined stays 0 and
            ' LoginT runs.
            If Form.Visible = True Then
                scriptResult = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                url = view2.CoreWebView2.Source
                If InStr(scriptResult, "お客様サイトへログイン", vbTextCompare) = 0 _
                   And InStr(url, "sbisec.co.jp", vbTextCompare) > 0 And Not IsLastSbiProcessLoginAccountDifferent() Then logined = 1
            End If
            If logined = 1 Then
                ' Clicks the parent of the 取引 image with a synthetic mouse event, the same pattern
                ' used for each later navigation step.
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=" + Chr(34) + "取引" + Chr(34) + "]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("FOOTER02", 0, 0)
                ' After each EdgeComplete wait, a ReturnCd of 8 or 9 ends the call with a
                ' step-specific message, and any other value continues.
                If ReturnCd = 8 Then
                    errmess = "失敗(取引 timeout)"
                    GoTo Exit_Function
                ElseIf ReturnCd = 9 Then
                    errmess = "失敗(FOOTER02 見つからず)"
                    GoTo Exit_Function
                End If
                Await Sleep(m_option_sleep)
                scriptResult = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                ' A trading page without 注文入力 marks the reused session as stale, so control falls
                ' through to a fresh login.
                If InStr(scriptResult, "注文入力", vbTextCompare) = 0 Then
                    logined = 0
                End If
            End If
            If logined = 0 Then
                Await LoginT()
                ' LoginT returning either 8 or -1 is reported as a login error.
                If ReturnCd = 8 Or ReturnCd = -1 Then
                    errmess = "失敗(ログインエラー)"
                    GoTo Exit_Function
                ElseIf ReturnCd = 9 Then
                    errmess = "失敗(IE TimeOut)"
                    GoTo Exit_Function
                End If
                Await Sleep(m_option_sleep)
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=" + Chr(34) + "取引" + Chr(34) + "]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("", 0, 0)
                If ReturnCd = 8 Then
                    errmess = "失敗(取引 timeout)"
                    GoTo Exit_Function
                ElseIf ReturnCd = 9 Then
                    errmess = "失敗(取引 見つからず)"
                    GoTo Exit_Function
                End If
                Await Sleep(m_option_sleep)
            End If
            ' Both fields are cleared only after a session is established, so the earlier exits
            ' keep their error text.
            mess = ""
            errmess = ""
            Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=" + Chr(34) + "口座管理" + Chr(34) + "]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete("", 0, 0)
            If ReturnCd = 8 Then
                errmess = "失敗(口座管理 timeout)"
                GoTo Exit_Function
            ElseIf ReturnCd = 9 Then
                errmess = "失敗(口座管理 見つからず)"
                GoTo Exit_Function
            End If
            Await Sleep(m_option_sleep)
            ' The 買付余力 target is an image-map area, so it is clicked directly rather than through
            ' its parent.
            Await view2.ExecuteScriptAsync("e=document.querySelector('area[alt=" + Chr(34) + "買付余力" + Chr(34) + "]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete("", 0, 0)
            If ReturnCd = 8 Then
                errmess = "失敗(買付余力 timeout)"
                GoTo Exit_Function
            ElseIf ReturnCd = 9 Then
                errmess = "失敗(買付余力 見つからず)"
                GoTo Exit_Function
            End If
            Await Sleep(m_option_sleep)
            Dim lastIndex As Integer
            scriptResult = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td').length;")
            ' With no cells the count is 0 and lastIndex is -1, so the loop never runs and txt
            ' stays empty.
            lastIndex = CInt(scriptResult) - 1
            For ix As Integer = 0 To lastIndex
                scriptResult = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td')[" + CStr(ix) + "].innerText;")
                ' Results are JSON strings, so quotes are stripped before the first five
                ' characters are compared with the label. For example, a match at index 12 reads
                ' cell 21.
                If Left(Replace(Trim(scriptResult), Chr(34), "", , , vbTextCompare), 5) = "必要精算額" Then
                    txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td')[" + CStr(ix + 9) + "].innerText;")
                    ' Strips the JSON quotes and the escaped two-character \n sequences, so
                    ' "1,000\n" becomes 1,000.
                    txt = Replace(Replace(txt, Chr(34), "", , , vbTextCompare), "\n", "", , , vbTextCompare)
                    Exit For
                End If
            Next
            mess = txt
        Catch ex As Exception
            DebugPrint("ClassSMBC::GetPositionList R:007", "Log.txt")
            mess = ""
            ' errmess keeps the exception message, while mess is overwritten with txt at
            ' Exit_Function.
            errmess = "システムエラー(" + ex.Message + ")"
        End Try
' Both error exits and normal completion end here; mess is set to txt on every path. txt is cleared
' at the start and holds only the amount, so without one mess ends empty.
Exit_Function:
        ' FinishSW is set to 1 on every path, including after an exception.
        FinishSW = 1
        mess = txt
    End Function

    Private Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr
End Class
