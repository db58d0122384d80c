' Cancels every pending IPO/PO lottery application through the embedded WebView2 browser. It first
' ensures a logged-in session, either by logging in or by leaving the agreement-document page via
' the top link. It then opens the IPO/PO list and repeats one cycle while a cancel link remains:
' open the cancel form, enter the trading password, submit, and return to the list. A failed
' cancel stops the loop with a message in errmess. An exception sets ReturnCd 8 and mess, and
' FinishSW is set to 1 on every exit path.
Option Compare Text

Imports Newtonsoft.Json

Partial Public Class ClassNomuraE
    Inherits ClassBase
    Implements IClassNomuraE

    Public Async Function OrderAllCancelIPOPOT(a区分 As String) As Task Implements IClassNomuraE.OrderAllCancelIPOPOT
        DebugPrint("ClassNomuraE::OrderAllCancelIPOPOT R:000", "Log.txt")

        Try
            ' When AssignForm returns True, the browser is initialized before any navigation is
            ' attempted.
            If AssignForm("野村", m_userid, m_pass, m_meigi, Me) Then Await InitializeAsync()
            If ModuleUnion.Form.Visible = False Then
                DebugPrint("ClassNomuraE::OrderAllCancelT R:001", "Log.txt")
                Await LoginT()
                ' ReturnCd 8 or -1 sets result to -2 and 9 sets it to 0. Both skip the listing.
                If ReturnCd = 8 Or ReturnCd = -1 Then
                    result = -2
                    Exit Try
                ElseIf ReturnCd = 9 Then
                    result = 0
                    Exit Try
                End If
                Await Sleep(m_option_sleep)
            Else
                DebugPrint("ClassNomuraE::OrderAllCancelT R:002", "Log.txt")
                ' An already visible form that sits on the agreement-document page only needs the
                ' top link clicked to reach the logged-in top page; any other page triggers a full
                ' login.
                If InStr(view2.CoreWebView2.Source, "https://hometrade.nomura.co.jp/web/rmfCmnCauSysLgaEtdDocAgreemAction.do") > 0 Then
                    Await ModuleUnion.DispatchByText("a", "トップ", 1)
                    Await EdgeComplete("ログイン日時", 0, 0)
                    Await Sleep(m_option_sleep)
                Else
                    Await LoginT()
                    If ReturnCd = 8 Or ReturnCd = -1 Then
                        result = -2
                        Exit Try
                    ElseIf ReturnCd = 9 Then
                        result = 0
                        Exit Try
                    End If
                    Await Sleep(m_option_sleep)
                End If
            End If

            DebugPrint("ClassNomuraE::OrderAllCancelIPOPOT R:001", "Log.txt")
            Await ModuleUnion.DispatchByText("a", "IPO/PO", 1)
            Await EdgeComplete("IPO/PO銘柄一覧", 0, 0)
            Await Sleep(m_option_sleep)
            ' Each pass cancels one application and goes back to the list, so the loop ends once
            ' the page no longer shows a cancel link.
            Do
                Dim html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' InStr returns a position, so any non-zero result counts as found.
                If InStr(ConvHTML(html), "抽選申込取消") Then
                    DebugPrint("ClassNomuraE::OrderAllCancelIPOPOT R:002", "Log.txt")
                    Await ModuleUnion.DispatchByText("a", "抽選申込取消", 1)
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                    ' JsonConvert.ToString produces a quoted, escaped JavaScript string literal,
                    ' so quotes or backslashes in the PIN cannot break the injected script.
                    Await view2.ExecuteScriptAsync("var e=document.getElementsByName('trhkPswd')[0];e.value=" & JsonConvert.ToString(m_pin) & ";")
                    DebugPrint("ClassNomuraE::OrderAllCancelIPOPOT R:003", "Log.txt")
                    ' The submit button is clicked by dispatching a synthetic click event that
                    ' does not bubble.
                    Await view2.ExecuteScriptAsync("var e=document.querySelector('#rmfTrdStkIpoDocWebDto > div.row.row-reverse > div.col-12.align-l.align-sd-c > button');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("IPO/PO銘柄一覧へ", 0, 0)
                    Await Sleep(m_option_sleep)

                    ' A ReturnCd of 8 after the submit counts as a failed cancel, and the page
                    ' text decides which error message is stored.
                    If ReturnCd = 8 Then
                        DebugPrint("ClassNomuraE::OrderAllCancelIPOPOT R:004", "Log.txt")
                        html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                        If InStr(ConvHTML(html), "取引パスワードに誤りがあります") > 0 Then
                            errmess = "失敗(取引パスワード不正)"
                        Else
                            errmess = "失敗(IPO取消に失敗しました)"
                        End If
                        Exit Do
                    End If

                    DebugPrint("ClassNomuraE::OrderAllCancelIPOPOT R:005", "Log.txt")
                    Await ModuleUnion.DispatchByText("a", "IPO/PO銘柄一覧へ", 1)
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                Else
                    Exit Do
                End If
            Loop
        Catch e As Exception
            DebugPrint("ClassNomuraE::OrderAllCancelT R:008", "Log.txt")
            ReturnCd = 8
            mess = "システムエラー(" & e.Message & ")"
        End Try

        DebugPrint("ClassNomuraE::OrderAllCancelT R:009", "Log.txt")
        ' This also runs after Exit Try and after a caught exception, so completion is always
        ' signalled.
        FinishSW = 1
    End Function

End Class
