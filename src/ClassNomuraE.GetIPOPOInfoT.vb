' Collects the broker site's IPO list into mess as comma-separated text. It first reaches a
' logged-in page, either by logging in through the embedded browser view2 or by clicking トップ on
' the document page that follows login. It then opens the IPO/PO list and checks every div on the
' page through script calls. For each div whose id starts with IPO_, it appends a ■■■ header, an
' issue line and one "label,value" row per table row. Every exit, including errors and early GoTo
' jumps, passes label_rtn, which sets FinishSW and closes a visible form.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Newtonsoft.Json

Partial Public Class ClassNomuraE
    Inherits ClassBase
    Implements IClassNomuraE

    Async Function GetIPOPOInfoT(ByVal a区分 As String) As Task
        ' GetTableCells fills these arrays and sets tblMaxRow; the loop below reads rows 1 to
        ' tblMaxRow, column 1 as the label and column 2 as the value.
        Dim tbl(1000, 20) As String
        Dim tbl2(1000, 20) As String
        Dim tblMaxRow As Integer
        Dim strt As Integer
        Dim endp As Integer

        DebugPrint("ClassNomuraE::GetIPOPOInfoT R:000", "Log.txt")

        Try
            'ユーザー登録してないよう促すメッセージがでている時の対応
            If AssignForm("野村", m_userid, m_pass, m_meigi, Me) = False Then GoTo label_AfterInit
            Await InitializeAsync()
label_AfterInit:
            'システム特有のエラーチェック
            If a区分 <> "IPO" Then
                errmess = "区分コードエラー"
                GoTo label_rtn
            End If

            'ログインしていない場合の処理
            If Form.Visible = True Then
                DebugPrint("ClassNomuraE::OrderAllCancelT R:002", "Log.txt")
                ' A visible form already on the post-login document page needs no new login:
                ' clicking トップ and waiting for ログイン日時 reaches the logged-in top page.
                If InStr(view2.CoreWebView2.Source, "https://hometrade.nomura.co.jp/web/rmfCmnCauSysLgaEtdDocAgreemAction.do", CompareMethod.Text) > 0 Then
                    Await DispatchByText("a", "トップ", 1)
                    Await EdgeComplete("ログイン日時", 0, 0)
                    Await Sleep(m_option_sleep)
                Else
                    Await LoginT()
                    ' ReturnCd 8 or -1 ends with result -2 and 9 with result 0, both without collecting
                    ' data.
                    If ReturnCd = 8 Or ReturnCd = -1 Then
                        result = -2
                        GoTo label_rtn
                    End If
                    If ReturnCd = 9 Then
                        result = 0
                        GoTo label_rtn
                    End If

                    Await Sleep(m_option_sleep)
                End If
            Else
                DebugPrint("ClassNomuraE::OrderAllCancelT R:001", "Log.txt")
                Await LoginT()
                If ReturnCd = 8 Or ReturnCd = -1 Then
                    result = -2
                    GoTo label_rtn
                End If
                If ReturnCd = 9 Then
                    result = 0
                    GoTo label_rtn
                End If

                Await Sleep(m_option_sleep)
            End If

            'IPO/POをクリックする
            DebugPrint("ClassNomuraE::GetIPOPOInfoT R:001", "Log.txt")
            mess = "" : errmess = ""
            Await DispatchByText("a", "IPO/PO", 1)
            Await EdgeComplete("IPO/PO銘柄一覧", 0, 0)
            Await Sleep(m_option_sleep)

            Dim MaxCount As Integer
            Dim i As Integer
            Dim j As Integer = 0

            ' ExecuteScriptAsync returns JSON text; Option Strict Off lets that numeric text
            ' convert to Integer implicitly.
            MaxCount = Await view2.ExecuteScriptAsync("document.getElementsByTagName('div').length;")
            mess = "" : errmess = ""
            For i = 0 To MaxCount - 1

                ' The id comes back as a quoted JSON string, so the quotes are removed before the
                ' IPO_ prefix test.
                txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('div')[" & i & "].id;")
                txt = Replace(txt, """", "")
                If Left(txt, 4) = "IPO_" Then
                    DebugPrint("ClassNomuraE::GetIPOPOInfoT R:003                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                            ", "Log.txt")

                    Dim TxOuterHtml As String = Await view2.ExecuteScriptAsync("document.getElementsByTagName('div')[" & i & "].outerHTML;")
                    TxOuterHtml = ConvHTML(Replace(Replace(TxOuterHtml, "\t", ""), "?", ""))

                    '銘柄情報の取得
                    Dim s銘柄コード As String = cutoff(TxOuterHtml, "<span class=txt-code>", "</span>", 1, strt, endp)
                    ' Each cutoff starts from the endp left by the previous call, so these three
                    ' calls must stay in this order.
                    Dim s銘柄名 As String = cutoff(TxOuterHtml, ">", "</span>", endp + 1, strt, endp)
                    Dim sナイター As String = cutoff(TxOuterHtml, ">", "</span>", endp + 8, strt, endp)

                    Call GetTableCells(TxOuterHtml, tbl, tbl2, tblMaxRow)

                    mess = mess & "■■■" & vbCrLf
                    mess = mess & "銘柄," & s銘柄コード & " " & s銘柄名 & " " & sナイター & vbCrLf


                    tbl(6, 2) = Replace(Replace(tbl(6, 2), "?", ""), " ", "")

                    For j = 1 To tblMaxRow

                        ' A value that contains commas, such as a price range "1,000～1,200円", is
                        ' wrapped in double quotes so it stays a single comma-separated field.
                        If InStr(tbl(j, 2), ",") > 0 Then
                            tbl(j, 2) = """" & tbl(j, 2) & """"
                        End If

                        tbl(j, 2) = Replace(Replace(tbl(j, 2), "?", ""), " ", "")
                        mess = mess & tbl(j, 1) & "," & tbl(j, 2) & vbCrLf
                    Next

                End If
            Next i
            DebugPrint("ClassNomuraE::GetIPOPOInfoT R:004", "Log.txt")

        Catch ex As Exception
            DebugPrint("ClassNomuraE::GetIPOPOInfoT R:005", "Log.txt")
            ' mess is cleared here, so no partial list is returned alongside the error text.
            mess = "" : errmess = "システムエラー(" & ex.Message & ")"
        End Try
label_rtn:
        ' Every exit path reaches this line, so FinishSW = 1 is set after a normal run, an error
        ' or an early return.
        FinishSW = 1
        DebugPrint("ClassNomuraE::GetIPOPOInfoT R:006", "Log.txt")

        Try
            ' Any error from stopping the view or closing the form is caught and ignored, so
            ' cleanup cannot raise an exception.
            If Form.Visible = True Then
                view2.Stop()
                Form.Close()
            End If
        Catch ex As Exception
        End Try
    End Function

End Class
