' Reads the IPO lottery-application list from the browser session and turns it into text lines of
' "code,status". The method first makes sure the shared form and WebView2 control are set up. It
' logs in, or recovers from an error page, when needed, then opens the IPO/PO list, checks the
' page text for the applied-issues heading, and reads the table two rows per issue through
' ExecuteScriptAsync. Results build up in the shared Plist, failures go to errmess or result, and
' every exit passes through Exit_function. Option Compare Text makes the equality tests and the
' InStr calls without an explicit mode ignore case.
Option Compare Text

Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks

Partial Public Class ClassNomuraE
    Inherits ClassBase
    Implements IClassNomuraE

    ''' <summary>
    ''' IPO/PO 申込状況取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Async Function GetIPOPOSubscribeStatusT(ByVal a区分 As String) As Task

        ' These are declared As Object so that the JSON text returned by ExecuteScriptAsync can be
        ' trimmed and have .replace called on it through late binding.
        Dim wd_lotteryResult As Object
        Dim wd_code As Object
        Dim wd_subscribeStatus As Object

        DebugPrint("ClassNomuraE::GetIPOPOSubscribeStatusT R:000")

        ' Both shared error fields are reset first so that a value from an earlier call cannot
        ' show up in this call's outcome.
        ErrCd = 0
        errmess = ""

        ' 入力チェック　区分
        If a区分 <> "IPO" Then
            ' Because of Option Compare Text, "ipo" also passes; any other value leaves with this
            ' message before the browser is touched.
            errmess = "区分コードエラー"
            ' This jump goes to Exit_function, which sets FinishSW = 1, so the host reads
            ' errmess as on every other path.
            GoTo Exit_function
        End If

        ' Any exception in this block, including one from a failing script call, is caught below
        ' and reported through errmess rather than rethrown.
        Try

            ' コントロールの有効性の判定
            ' フォームが有効なとき
            If AssignForm("野村", m_userid, m_pass, m_meigi, Me) Then
                ' 初期化
                Await InitializeAsync()
            End If

            ' ログオン
            If Form.Visible = False Then
                ' A hidden form leads to a full login before the list is read.
                DebugPrint("ClassNomuraE::GetPositionList R:001")
                Await LoginT()
                ' ReturnCd 8 or -1 sets result to -2, and ReturnCd 9 sets it to 0; both leave
                ' errmess empty and skip the list read entirely.
                If ReturnCd = 8 Or ReturnCd = -1 Then
                    '異なるパスワードでアカウントがロック状態
                    result = -2
                    GoTo Exit_function
                ElseIf ReturnCd = 9 Then
                    '不正なパスワードによる認証失敗
                    result = 0
                    GoTo Exit_function
                End If
                ' 処理休止
                Await Sleep(m_option_sleep)
            Else
                ' With the form already visible, the current page decides the path: on the error
                ' page it clicks the first "トップ" link and waits for "ログイン日時" instead of logging in
                ' again.
                DebugPrint("ClassNomuraE::GetPositionList R:002")
                'コードエラーキャッチし、情報取得のためログイン再実行
                If InStr(view2.CoreWebView2.Source, "https://hometrade.nomura.co.jp/web/rmfCmnCauSysLgaEtdDocAgreemAction.do", CompareMethod.Text) > 0 Then
                    'コードエラー時
                    ' トップページへ遷移
                    Await DispatchByText("a", "トップ", 1)
                    ' 処理休止
                    Await EdgeComplete("ログイン日時", 0, 0)
                Else
                    'その他エラー時
                    ' ログオン
                    Await LoginT()
                    ' This uses the same ReturnCd-to-result mapping as the hidden-form path above.
                    If ReturnCd = 8 Or ReturnCd = -1 Then
                        '異なるパスワードでアカウントがロック状態
                        result = -2
                        GoTo Exit_function
                    ElseIf ReturnCd = 9 Then
                        '不正なパスワードによる認証失敗
                        result = 0
                        GoTo Exit_function
                    End If
                    ' 処理休止
                    Await Sleep(m_option_sleep)
                End If

            End If

            DebugPrint("ClassNomuraE::GetIPOPOSubscribeStatus R:001")
            ' Plist is cleared only after login has passed, so an early login exit leaves the
            ' previous list in place.
            Plist = ""
            errmess = ""
            DebugPrint("ClassNomuraE::GetIPOPOSubscribeStatus R:002")

            ' IPO/PO銘柄一覧へ遷移
            Await DispatchByText("a", "IPO/PO", 1)
            ' It clicks the first "IPO/PO" link, then waits for the list heading before any script
            ' reads the page.
            Await EdgeComplete("IPO/PO銘柄一覧", 0, 0)

            ' スリープ
            Await Sleep(m_option_sleep)

            ' ExecuteScriptAsync returns the value JSON-encoded, so this is a quoted string with
            ' escape sequences; InStr still finds the heading inside it.
            txt = Await view2.ExecuteScriptAsync("document.body.innerText;")

            ' When the heading is missing, nothing is read and errmess stays empty, so the caller
            ' gets an empty Plist rather than an error.
            If InStr(txt, "お客様のお申込み状況（抽選申込済銘柄）の一覧表です", CompareMethod.Text) <> 0 Then
                DebugPrint("ClassNomuraE::GetIPOPOSubscribeStatus R:003")

                'htmlのtableタグ内のtrタグ分ループ
                Dim tr_length As Object
                Dim Loop_i As Object
                ' The row count arrives as JSON text such as "6"; late binding turns it into a
                ' number for the loop bound below.
                tr_length = Await view2.ExecuteScriptAsync("document.querySelector('#tiles\\.RmfTrdStkIpoLst > div:nth-child(5) > div > table > tbody').getElementsByTagName('tr').length;")

                DebugPrint("ClassNomuraE::GetIPOPOSubscribeStatus R:003-1 tr_length=" & tr_length)

                ' Each issue occupies two rows. For "6" the bound is 6/2-1 = 2, so Loop_i runs 0,
                ' 1, 2 and reads rows 0-1, 2-3 and 4-5.
                For Loop_i = 0 To (tr_length / 2 - 1)

                    ' On the even row of a pair, the issue code is the element with class txt-code
                    ' inside the second cell.
                    wd_code = Await view2.ExecuteScriptAsync("document.querySelector('#tiles\\.RmfTrdStkIpoLst > div:nth-child(5) > div > table > tbody').getElementsByTagName('tr')[" & Loop_i * 2 & "].getElementsByTagName('td')[1].getElementsByClassName('txt-code')[0].innerText;")
                    ' On the odd row of the same pair, the second cell holds the lottery result
                    ' and the third cell the application status.
                    wd_lotteryResult = Await view2.ExecuteScriptAsync("document.querySelector('#tiles\\.RmfTrdStkIpoLst > div:nth-child(5) > div > table > tbody').getElementsByTagName('tr')[" & Loop_i * 2 + 1 & "].getElementsByTagName('td')[1].innerText;")
                    wd_subscribeStatus = Await view2.ExecuteScriptAsync("document.querySelector('#tiles\\.RmfTrdStkIpoLst > div:nth-child(5) > div > table > tbody').getElementsByTagName('tr')[" & Loop_i * 2 + 1 & "].getElementsByTagName('td')[2].innerText;")

                    '整形
                    wd_code = Trim(wd_code)
                    wd_lotteryResult = Trim(wd_lotteryResult)
                    wd_subscribeStatus = Trim(wd_subscribeStatus)
                    ' Stripping the JSON quotes and turning each two-character "\n" escape into
                    ' "_" leaves a single-line value.
                    wd_code = wd_code.replace("""", "")
                    wd_lotteryResult = wd_lotteryResult.replace("""", "")
                    wd_lotteryResult = wd_lotteryResult.replace("\n", "_")
                    wd_subscribeStatus = wd_subscribeStatus.replace("""", "")
                    wd_subscribeStatus = wd_subscribeStatus.replace("\n", "_")

                    ' When the code script yields null, its JSON text is the word null, and the
                    ' pair adds nothing to Plist.
                    If wd_code = "null" Then
                        DebugPrint("ClassNomuraE::GetIPOPOSubscribeStatus tmp_code = null")
                    Else
                        ' A non-empty lottery result decides the label; an empty one falls through
                        ' to the status cell below.
                        If wd_lotteryResult <> "" Then
                            '抽選結果
                            DebugPrint("ClassNomuraE::GetIPOPOSubscribeStatus tmp_抽選結果当選数量 = " & wd_lotteryResult)
                            ' Order matters here. "繰上当選なし" also contains "なし" and "当選", so it is
                            ' tested first; any other "なし" then maps to 落選 before the 補欠 and 当選
                            ' tests run.
                            If InStr(wd_lotteryResult, "繰上当選なし") Then
                                Plist = Plist & wd_code & "," & "繰上なし" & vbNewLine
                            ElseIf InStr(wd_lotteryResult, "なし") Then
                                Plist = Plist & wd_code & "," & "落選" & vbNewLine
                            ElseIf InStr(wd_lotteryResult, "補欠") Then

                                ' The status is re-read from the first cell of the same odd row.
                                ' nth-child counts from 1, so Loop_i=1 gives index 3 above and
                                ' nth-child(4) here, which is the same row.
                                wd_subscribeStatus = Await view2.ExecuteScriptAsync("document.querySelector('#tiles\\.RmfTrdStkIpoLst > div:nth-child(5) > div > table > tbody > tr:nth-child(" & Loop_i * 2 + 2 & ") > td:nth-child(1)').innerText;")
                                wd_subscribeStatus = wd_subscribeStatus.replace("""", "")
                                wd_subscribeStatus = wd_subscribeStatus.replace("\n", "_")
                                wd_subscribeStatus = wd_subscribeStatus.replace(" ", "")
                                ' Spaces are removed first. If the text then starts with "_",
                                ' every "_" is dropped, so "_購入_未申込" becomes "購入未申込".
                                If Left(wd_subscribeStatus, 1) = "_" Then
                                    wd_subscribeStatus = wd_subscribeStatus.replace("_", "")
                                End If


                                ' The text "--", 購入未申込, or anything holding both 購入 and 未申込 keeps
                                ' the 補欠 label; 当選せず becomes 落選; any other text is written as
                                ' cleaned.
                                If wd_subscribeStatus = "--" Then
                                    Plist = Plist & wd_code & "," & "補欠" & vbNewLine
                                ElseIf wd_subscribeStatus = "購入未申込" Then
                                    Plist = Plist & wd_code & "," & "補欠" & vbNewLine
                                ElseIf wd_subscribeStatus = "購入_未申込" Then
                                    Plist = Plist & wd_code & "," & "補欠" & vbNewLine
                                ElseIf InStr(wd_subscribeStatus, "購入") <> 0 And InStr(wd_subscribeStatus, "未申込") <> 0 Then
                                    Plist = Plist & wd_code & "," & "補欠" & vbNewLine
                                ElseIf wd_subscribeStatus = "当選せず" Then
                                    Plist = Plist & wd_code & "," & "落選" & vbNewLine
                                Else
                                    Plist = Plist & wd_code & "," & wd_subscribeStatus & vbNewLine
                                End If
                            ElseIf InStr(wd_lotteryResult, "当選") Then
                                ' This repeats the re-read and cleanup of the 補欠 branch, for a
                                ' result that only says 当選.
                                wd_subscribeStatus = Await view2.ExecuteScriptAsync("document.querySelector('#tiles\\.RmfTrdStkIpoLst > div:nth-child(5) > div > table > tbody > tr:nth-child(" & Loop_i * 2 + 2 & ") > td:nth-child(1)').innerText;")
                                wd_subscribeStatus = wd_subscribeStatus.replace("""", "")
                                wd_subscribeStatus = wd_subscribeStatus.replace("\n", "_")
                                wd_subscribeStatus = wd_subscribeStatus.replace(" ", "")
                                If Left(wd_subscribeStatus, 1) = "_" Then
                                    wd_subscribeStatus = wd_subscribeStatus.replace("_", "")
                                End If

                                ' The mapping mirrors the 補欠 branch but writes 当選 in place of 補欠.
                                If wd_subscribeStatus = "--" Then
                                    Plist = Plist & wd_code & "," & "当選" & vbNewLine
                                ElseIf wd_subscribeStatus = "購入未申込" Then
                                    Plist = Plist & wd_code & "," & "当選" & vbNewLine
                                ElseIf wd_subscribeStatus = "購入_未申込" Then
                                    Plist = Plist & wd_code & "," & "当選" & vbNewLine
                                ElseIf InStr(wd_subscribeStatus, "購入") <> 0 And InStr(wd_subscribeStatus, "未申込") <> 0 Then
                                    Plist = Plist & wd_code & "," & "当選" & vbNewLine
                                ElseIf wd_subscribeStatus = "当選せず" Then
                                    Plist = Plist & wd_code & "," & "落選" & vbNewLine
                                Else
                                    Plist = Plist & wd_code & "," & wd_subscribeStatus & vbNewLine
                                End If
                            ElseIf InStr(wd_lotteryResult, "購入辞退") Then
                                Plist = Plist & wd_code & "," & "購入辞退" & vbNewLine
                            ElseIf InStr(wd_lotteryResult, "落選") Then
                                Plist = Plist & wd_code & "," & "落選" & vbNewLine
                            Else
                                ' Lottery text that matches none of the tests is written as it
                                ' stands, with its escapes already turned into "_".
                                Plist = Plist & wd_code & "," & wd_lotteryResult & vbNewLine
                            End If

                        Else
                            '銘柄状態が「抽選申込済」の場合
                            DebugPrint("ClassNomuraE::GetIPOPOSubscribeStatus tmp_銘柄状態 = " & wd_subscribeStatus)
                            ' A status holding both 抽選申込 and 受付中 is written as 申込中; every other
                            ' status is written after line-feed removal.
                            If InStr(wd_subscribeStatus, "抽選申込") Then
                                If InStr(wd_subscribeStatus, "受付中") Then
                                    Plist = Plist & wd_code & "," & "申込中" & vbNewLine
                                Else
                                    ' Replace with vbLf removes real line-feed characters, which
                                    ' are separate from the escaped "\n" pairs already turned into
                                    ' "_".
                                    wd_subscribeStatus = Replace(wd_subscribeStatus, vbLf, "")
                                    Plist = Plist & wd_code & "," & wd_subscribeStatus & vbNewLine
                                End If
                            Else
                                wd_subscribeStatus = Replace(wd_subscribeStatus, vbLf, "")
                                Plist = Plist & wd_code & "," & wd_subscribeStatus & vbNewLine
                            End If
                        End If

                    End If
                Next
            Else
                DebugPrint("お客様のお申込み状況（抽選申込済銘柄）の一覧表です,が見つからず")
            End If

        Catch ex As Exception
            DebugPrint("ClassNomuraE:: GetIPOPOSubscribeStatus R:004")
            ' Rows added before the failure stay in Plist, so errmess has to be checked before the
            ' list is used.
            errmess = "システムエラー(" & ex.Message & ")"
        End Try

Exit_function:
        ' The GoTo jumps from inside the Try land here as well, since VB allows leaving a Try
        ' block by jumping to a label after it.
        DebugPrint("ClassNomuraE::GetIPOPOSubscribeStatus R:005")
        ' FinishSW is set on every path.
        FinishSW = 1

Exit_Sub:
    End Function

End Class
