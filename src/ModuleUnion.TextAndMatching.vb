' Provides string helpers (normalizing, counting, cutting text between delimiters, stripping tags,
' quoting command-line arguments), debug logging with an optional popup and mail step,
' module-level login and cell-address state, and a quantity-matching routine over a
' two-dimensional string table. Option Compare Text makes =, < and Select Case comparisons in this
' module case-insensitive. PreMatching and TradeMatching read the same row layout of meisai and
' derive Syurui, keyvalue and Zan for each row. They then use FindNext1 and FindNext2 to pair
' Syurui 2 or 3 rows with later Syurui 1 rows that have the same key. Errors in those routines are
' written to Log.txt through DebugPrint and returned in error_mess.
Option Compare Text

Partial Module ModuleUnion
    ''' <summary>
    ''' Temporary username/password pairs, one pair per company key that ClearTmpLogininfo accepts;
    ''' they are module-level, so they stay set for the life of the process until that method blanks
    ''' them.
    ''' </summary>
    Public g_sbi_tmp_username As String, g_sbi_tmp_password As String,
        g_gmo_tmp_username As String, g_gmo_tmp_password As String,
        g_livestar_tmp_username As String, g_livestar_tmp_password As String,
        g_kabucom_tmp_username As String, g_kabucom_tmp_password As String,
        g_okasan_tmp_username As String, g_okasan_tmp_password As String,
        g_monex_tmp_username As String, g_monex_tmp_password As String,
        g_rakuten_tmp_username As String, g_rakuten_tmp_password As String,
        g_smbc_tmp_username As String, g_smbc_tmp_password As String,
        g_matsui_tmp_username As String, g_matsui_tmp_password As String,
        g_Nomura_tmp_username As String, g_Nomura_tmp_password As String,
        g_Daiwa_tmp_username As String, g_Daiwa_tmp_password As String,
        g_Mizuho_tmp_username As String, g_Mizuho_tmp_password As String,
        g_Ando_tmp_username As String, g_Ando_tmp_password As String,
        g_dmm_tmp_username As String, g_dmm_tmp_password As String,
        g_Iwai_tmp_username As String, g_Iwai_tmp_password As String,
        g_Tokai_tmp_username As String, g_Tokai_tmp_password As String,
        g_Tachibana_tmp_username As String, g_Tachibana_tmp_password As String

    Sub ClearTmpLogininfo(ByVal company As String)
        ' The key is lowercased and, under Option Compare Text, Case labels match
        ' case-insensitively, so the mixed-case labels still match; an unknown key falls through
        ' and changes nothing. Fields are set to empty strings, not Nothing.
        Select Case LCase(company)
            Case "gmo"
                g_gmo_tmp_username = ""
                g_gmo_tmp_password = ""
            Case "sbi"                            'SBI
                g_sbi_tmp_username = ""
                g_sbi_tmp_password = ""
            Case "livestar"
                g_livestar_tmp_username = ""
                g_livestar_tmp_password = ""
            Case "kabucom"
                g_kabucom_tmp_username = ""
                g_kabucom_tmp_password = ""
            Case "okasan"
                g_okasan_tmp_username = ""
                g_okasan_tmp_password = ""
            Case "monex"
                g_monex_tmp_username = ""
                g_monex_tmp_password = ""
            Case "rakuten"
                g_rakuten_tmp_username = ""
                g_rakuten_tmp_password = ""
            Case "matsui", "MatsuiPCOneDay"
                g_matsui_tmp_username = ""
                g_matsui_tmp_password = ""
            Case "smbc"
                g_smbc_tmp_username = ""
                g_smbc_tmp_password = ""
            Case "nomura"
                g_Nomura_tmp_username = ""
                g_Nomura_tmp_password = ""
            Case "daiwa"
                g_Daiwa_tmp_username = ""
                g_Daiwa_tmp_password = ""
            Case "mizuho"
                g_Mizuho_tmp_username = ""
                g_Mizuho_tmp_password = ""
            Case "ando"
                g_Ando_tmp_username = ""
                g_Ando_tmp_password = ""
            Case "dmm"
                g_dmm_tmp_username = ""
                g_dmm_tmp_password = ""
            Case "Iwai"
                g_Iwai_tmp_username = ""
                g_Iwai_tmp_password = ""
            Case "Tokai"
                g_Tokai_tmp_username = ""
                g_Tokai_tmp_password = ""
            Case "Tachibana"
                g_Tachibana_tmp_username = ""
                g_Tachibana_tmp_password = ""
        End Select
    End Sub


    Function DebugPrint(ByVal msg As String, Optional ByVal fname As String = "") As String
        ' With no file name nothing is written; a relative name such as Log.txt resolves against
        ' the current directory, and the file is created on the first append.
        If fname <> "" Then System.IO.File.AppendAllText(fname, msg & vbCrLf)
    End Function


    ''' <summary>
    ''' When True, DebugMsgBox shows no dialog and returns 0.
    ''' </summary>
    Public g_debugmsgbox_pupupdisable As Boolean
    ''' <summary>
    ''' When True, DebugMsgBox also passes each message to an external PowerShell mail script.
    ''' </summary>
    Public g_debugmsgbox_mailenable As Boolean

    Function DebugMsgBox(ByVal msg As String, Optional ByVal attr As MsgBoxStyle = MsgBoxStyle.DefaultButton1, Optional ByVal title As String = "") As Integer
        Dim r As Integer

        ' The message is logged before anything else, so it reaches Log.txt even when the popup is
        ' suppressed.
        DebugPrint(msg, "Log.txt")
        'debug
        If g_debugmsgbox_pupupdisable = False Then
            If title = "" Then
                r = MsgBox(msg, attr)
            Else
                r = MsgBox(msg, attr, title)
            End If
        Else
            r = 0
        End If

        If g_debugmsgbox_mailenable Then
            Dim arg As String
            ' The message is wrapped by QuoteCommandLineArgument so that spaces, quotes and
            ' backslashes in it arrive as a single script argument.
            arg = "powershell -ExecutionPolicy Unrestricted -File C:\talbevoRSSAddin\izarss_sendmail.ps1 " & QuoteCommandLineArgument(msg)
            ' Dir returns an empty string when the script is absent, so the mail step is silently
            ' skipped; Run is called without waiting, so the dialog result is returned without
            ' waiting for the script.
            If Dir("C:\talbevoRSSAddin\izarss_sendmail.ps1") <> "" Then
                CreateObject("Wscript.shell").run(arg)
            End If
        End If
        Return r
    End Function

    ''' <summary>
    ''' Escapes one argument for a Windows command line. Backslashes are counted rather than written
    ''' until the next character shows whether they come before a quote. Example: 5"\ becomes
    ''' "5\"\\".
    ''' </summary>
    Private Function QuoteCommandLineArgument(ByVal s As String) As String
        If s Is Nothing Then s = ""
        Dim sb As New System.Text.StringBuilder()
        Dim backslashes As Integer = 0
        sb.Append(""""c)
        For Each ch As Char In s
            If ch = "\"c Then
                backslashes += 1
            ElseIf ch = """"c Then
                ' Before a quote, each pending backslash is doubled and one more backslash escapes
                ' the quote itself.
                sb.Append("\"c, backslashes * 2 + 1)
                sb.Append(""""c)
                backslashes = 0
            Else
                ' Backslashes that are not followed by a quote are literal, so they are written
                ' unchanged.
                sb.Append("\"c, backslashes)
                sb.Append(ch)
                backslashes = 0
            End If
        Next
        ' Trailing backslashes are doubled so the closing quote is not read as escaped.
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Cell addresses stored by データ位置情報設定; they are shared module state for other code to read.
    ''' </summary>
    Public g_状態_address As String, g_コード_address As String,
        g_市場_address As String, g_名前_address As String,
        g_株数_address As String, g_取引区分_address As String,
        g_建て_address As String, g_執行_address As String,
        g_指値_address As String, g_逆指値_address As String,
        g_逆指値発動後指値_address As String, g_仕掛けパレット_address As String,
        g_手仕舞いパレット_address As String

    Sub データ位置情報設定(ByVal arg_状態_address As String,
                      ByVal arg_コード_address As String,
                      ByVal arg_市場_address As String,
                      ByVal arg_名前_address As String,
                      ByVal arg_株数_address As String,
                      ByVal arg_取引区分_address As String,
                      ByVal arg_建て_address As String,
                      ByVal arg_執行_address As String,
                      ByVal arg_指値_address As String,
                      ByVal arg_逆指値_address As String,
                      ByVal arg_逆指値発動後指値_address As String,
                      ByVal 仕掛けパレット_address As String)
        ' Each argument is copied straight into its module-level field, replacing any earlier
        ' value; nothing is checked.
        g_状態_address = arg_状態_address
        g_コード_address = arg_コード_address
        g_市場_address = arg_市場_address
        g_名前_address = arg_名前_address
        g_株数_address = arg_株数_address
        g_取引区分_address = arg_取引区分_address
        g_建て_address = arg_建て_address
        g_執行_address = arg_執行_address
        g_指値_address = arg_指値_address
        g_逆指値_address = arg_逆指値_address
        g_逆指値発動後指値_address = arg_逆指値発動後指値_address
        g_仕掛けパレット_address = 仕掛けパレット_address
        g_手仕舞いパレット_address = 仕掛けパレット_address
    End Sub

    ''' <summary>
    ''' Collects every substring between aStart and the following aEnd, matching case-insensitively,
    ''' and joins the results with commas. Example: base "&lt;a&gt;1&lt;/a&gt;&lt;A&gt;2&lt;/a&gt;",
    ''' start "&lt;a&gt;" and end "&lt;/a&gt;" give "1,2". An unterminated start ends the scan, and
    ''' no match gives "".
    ''' </summary>
    Public Function GetSandwichedStringList(aBase As String, aStart As String, aEnd As String) As String
        Dim aStartPoint As Integer
        Dim aEndPoint As Integer
        Dim ret As String = ""
        Dim aStartFrom As Integer = 1
        Dim aCount As Integer = 0

        Do
            aStartPoint = InStr(aStartFrom, aBase, aStart, CompareMethod.Text)
            If aStartPoint = 0 Then Exit Do
            ' Moving past the delimiter keeps it out of the extracted text.
            aStartPoint += Len(aStart)

            aEndPoint = InStr(aStartPoint, aBase, aEnd, CompareMethod.Text)
            If aEndPoint = 0 Then Exit Do

            aCount += 1

            If aCount = 1 Then
                ret = Mid(aBase, aStartPoint, aEndPoint - aStartPoint)
            Else
                ret &= "," & Mid(aBase, aStartPoint, aEndPoint - aStartPoint)
            End If

            ' The next search starts after the end delimiter, so pairs never overlap.
            aStartFrom = aEndPoint + Len(aEnd)
        Loop

        Return ret
    End Function

    ''' <summary>
    ''' Counts occurrences of s2 in s1 after trimx normalizes both, so whitespace, quotes and case
    ''' are ignored. Restarting at p + 1 counts overlapping hits: "aaa" and "aa" give 2.
    ''' </summary>
    Function FindKaisu(ByVal s1 As String, ByVal s2 As String) As Integer

        Dim p As Integer = 0
        Dim t1 As String = trimx(s1, 0)
        Dim t2 As String = trimx(s2, 0)

        FindKaisu = 0
        Do
            p = InStr(p + 1, t1, t2, CompareMethod.Text)
            If p = 0 Then Exit Do
            FindKaisu += 1
        Loop

        Exit Function
    End Function

    ''' <summary>
    ''' Removes CR, LF, tab, space and double quote, then lowercases unless lc is nonzero. Example:
    ''' " A B" &amp; vbCrLf gives "ab".
    ''' </summary>
    Function trimx(ByVal x As String, Optional ByVal lc As Integer = 0) As String
        trimx = Replace(x, vbCr, "")
        trimx = Replace(trimx, vbLf, "")
        trimx = Replace(trimx, vbTab, "")
        trimx = Replace(trimx, " ", "")
        trimx = Replace(trimx, Chr(34), "")
        If lc = 0 Then
            trimx = LCase(trimx)
        End If

    End Function

    ''' <summary>
    ''' Makes the same removals as trimx but keeps the case.
    ''' </summary>
    Function trimx_noLcase(ByVal x As String, Optional ByVal lc As Integer = 0) As String
        trimx_noLcase = Replace(x, vbCr, "")
        trimx_noLcase = Replace(trimx_noLcase, vbLf, "")
        trimx_noLcase = Replace(trimx_noLcase, vbTab, "")
        trimx_noLcase = Replace(trimx_noLcase, " ", "")
        trimx_noLcase = Replace(trimx_noLcase, Chr(34), "")
    End Function

    ''' <summary>
    ''' Turns each question mark (character code 63) into a space, then removes all double quotes
    ''' and spaces, so "a?b c" gives "abc". Replacing one character with one keeps Len(S) fixed, so
    ''' the loop bound stays valid.
    ''' </summary>
    Function Trimz(ByVal S As String) As String
        Dim i As Integer
        For i = 1 To Len(S)
            If Asc(Mid(S, i, 1)) = 63 Then
                If i = 1 Then
                    S = " " & Mid(S, 2)
                Else
                    S = Left(S, i - 1) & " " & Mid(S, i + 1)
                End If
            End If
        Next

        Trimz = Replace(Replace(S, Chr(34), ""), " ", "")
    End Function

    ''' <summary>
    ''' Returns the text between the first c1 at or after position p and the next c2 after it. The
    ''' search runs on lowercased copies, but the cut is taken from the original x. An empty c1
    ''' starts at p, and an empty c2 runs to the end. Example: x "ab[cd]e", c1 "[", c2 "]" give
    ''' "cd", with q1 = 3+1+1 = 5 and q2 = 6. If either delimiter is missing, the result is "" and
    ''' q1 and q2 are 0.
    ''' </summary>
    Public Function cutoff(ByVal x As String, ByVal c1 As String, ByVal c2 As String, Optional ByVal p As Integer = 1, Optional ByRef q1 As Integer = 0, Optional ByRef q2 As Integer = 0) As String
        Dim c1len As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim n As Integer

        ' A p of 0 is treated as 1, since InStr positions start at 1.
        If p = 0 Then
            i = 1
        Else
            i = p
        End If

        Dim lcx = LCase(x)
        Dim lcc1 = LCase(c1)
        Dim lcc2 = LCase(c2)
        c1len = Len(c1)
        If c1 = "" Then
            j = i
        Else
            j = InStr(i, lcx, lcc1, CompareMethod.Text)
        End If
        If j <> 0 Then
            k = 1
        Else
            k = 0
        End If
        If k = 1 Then
            If c2 = "" Then
                ' Len(x)+1 makes the Mid length reach the last character.
                l = Len(x) + 1
            Else
                l = InStr(j + c1len, lcx, lcc2, CompareMethod.Text)
            End If
            If l <> 0 Then
                n = 1
            Else
                n = 0
            End If
        End If

        If k = 1 And n = 1 Then
            cutoff = Mid(x, j + Len(c1), l - j - Len(c1))
            q1 = j + c1len + 1
            q2 = l
        Else
            cutoff = ""
            q1 = 0
            q2 = 0
        End If
        Return cutoff
    End Function

    ''' <summary>
    ''' Joins rows 1 to index of cells, eight columns per row. Columns are separated by tabs, rows
    ''' by CRLF, and no CRLF follows the last row.
    ''' </summary>
    Public Function editlist(ByVal index As Integer, ByVal cells(,) As String) As String
        Dim r As String = ""
        Dim j As Integer

        For i As Integer = 1 To index
            Try
                For j = 1 To 8
                    r &= cells(i, j)
                    If j < 8 Then
                        r &= vbTab
                    Else
                        If Not i = index Then
                            r &= vbCrLf
                        End If
                    End If
                Next
            Catch ex As Exception
                ' If reading a cell fails, the cells already appended stay, and the row is still
                ' ended with CRLF unless it is the last, so later rows keep their place.
                If Not i = index Then
                    r &= vbCrLf
                End If
            End Try
        Next

        Return r

    End Function
    ''' <summary>
    ''' Removes everything from a &lt; to the next &gt;, so markup tags are dropped and the text
    ''' between them is kept; "&lt;b&gt;x&lt;/b&gt;" gives "x".
    ''' </summary>
    Function cdataconv(ByVal str As String) As String
        Dim r As New System.Text.RegularExpressions.Regex("<[^>]*>", System.Text.RegularExpressions.RegexOptions.Multiline)
        Return r.Replace(str, "")
    End Function

    ''' <summary>
    ''' Reorganizes meisai in place. Rows are read until the first empty column 3, and Syurui 2 rows
    ''' are netted against later Syurui 1 rows with the same key. Partly used rows are split, and
    ''' the Syurui 1 quantities still open are gathered into summary rows written at the top,
    ''' followed by the rebuilt rows. Returns False with error_mess filled when any step raises an
    ''' error.
    ''' </summary>
    Public Function PreMatching(ByRef meisai(,) As String, ByRef error_mess As String) As Boolean
        Dim k As Integer
        Dim kw(10000, 19) As String

        Dim Tmptbl(10000, 17) As String
        Dim Hoyutbl(1000, 17) As String
        Dim Syurui(10000) As Integer
        Dim Syurui2(10000) As Integer
        Dim keyvalue(10000) As String
        Dim keyvalue2(10000) As String
        Dim Zan(10000) As Integer

        Dim fm1 As Integer
        Dim fm2 As Integer
        Dim fm As Integer
        Dim m As Integer
        Dim j As Integer
        Dim z As Integer
        Dim ms() As String
        Dim h As Integer
        Dim k0 As Integer
        Dim aa As Integer

        error_mess = ""
        On Error GoTo L0

        m = 0
        ' j becomes the number of filled rows; if none of rows 1 to 10000 has an empty column 3, j
        ' stays 0, and an array with fewer rows raises an error that goes to L0.
        For m = 1 To 10000
            If meisai(m, 3) = "" Then
                j = m - 1
                Exit For
            End If
        Next

        For m = 1 To j
            ' An empty column 5 marks a row as Syurui 1; anything else marks it as Syurui 2.
            If meisai(m, 5) = "" Then
                Syurui(m) = 1
            Else
                Syurui(m) = 2
            End If
            ' When column 12 is "1", the key uses only columns 1, 3, 7 and 8; otherwise columns 2,
            ' 4 and 10 are added. Spaces are removed so that spacing differences do not split
            ' keys.
            If meisai(m, 12) = "1" Then
                keyvalue(m) = Replace(meisai(m, 1) & meisai(m, 3) & meisai(m, 7) & meisai(m, 8), " ", "")
            Else
                keyvalue(m) = Replace(meisai(m, 1) & meisai(m, 2) & meisai(m, 3) & meisai(m, 7) & meisai(m, 8) & meisai(m, 4) & meisai(m, 10), " ", "")
            End If

            ' Non-numeric quantities count as 0, so those rows never match.
            If IsNumeric(meisai(m, 9)) Then
                Zan(m) = Integer.Parse(meisai(m, 9))
            Else
                DebugPrint("meisai(m, 9)=" & meisai(m, 9), "Log.txt")
                Zan(m) = 0
            End If
        Next

        For n As Integer = 1 To j
            For z = 1 To 19
                If z = 1 Then
                    kw(n + 1, z) = keyvalue(n)
                End If
                If z = 2 Then
                    kw(n + 1, z) = Zan(n).ToString
                End If

                If z >= 3 Then
                    kw(n + 1, z) = meisai(n, z - 2)
                End If
            Next
        Next


        fm = 0
        ' First pass, applied only to rows whose column 12 is "2": the row's whole Zan is
        ' subtracted from the first later Syurui 1 row with the same key, which may then go
        ' negative, and the row's own Zan is zeroed. Advancing fm by one each time visits every
        ' candidate once.
        Do
            fm = FindNext1(Syurui, Zan, j, fm)
            If fm = 0 Then Exit Do
            If meisai(fm, 12) = "2" Then
                fm1 = FindNext2(Syurui, keyvalue, Zan, j, fm)
                If fm1 > 0 Then
                    Zan(fm1) = Zan(fm1) - Zan(fm)
                    Zan(fm) = 0 '100527
                End If
            End If
            fm = fm + 1
        Loop

        k = 0
        For m = 1 To j
            ' Rows with column 12 "2" and open quantity are emitted again; all other rows are
            ' copied unchanged with their original key.
            If meisai(m, 12) = "2" And Zan(m) > 0 Then
                If IsNumeric(meisai(m, 9)) Then
                    fm2 = Integer.Parse(meisai(m, 9))
                Else
                    DebugPrint("2.meisai(m, 9)=" & meisai(m, 9), "Log.txt")
                    fm2 = Zan(m)
                End If
                ' Untouched rows keep their quantity but take the short key built from columns 1,
                ' 3, 7 and 8.
                If fm2 = Zan(m) Then
                    k = k + 1
                    For z = 1 To 17
                        Tmptbl(k, z) = meisai(m, z)
                    Next
                    keyvalue2(k) = Replace(meisai(m, 1) & meisai(m, 3) & meisai(m, 7) & meisai(m, 8), " ", "")
                    Syurui2(k) = Syurui(m)
                Else
                    ' A partly used row is split in two: the used part keeps the full key and the
                    ' open part gets the short key. Example: column 9 is 300 and Zan is 100,
                    ' giving rows of 200 and 100.
                    k = k + 1
                    For z = 1 To 17
                        Tmptbl(k, z) = meisai(m, z)
                    Next
                    Tmptbl(k, 9) = (fm2 - Zan(m)).ToString
                    keyvalue2(k) = keyvalue(m)
                    Syurui2(k) = Syurui(m)
                    k = k + 1
                    For z = 1 To 17
                        Tmptbl(k, z) = meisai(m, z)
                    Next
                    Tmptbl(k, 9) = Zan(m).ToString
                    keyvalue2(k) = Replace(meisai(m, 1) & meisai(m, 3) & meisai(m, 7) & meisai(m, 8), " ", "")
                    Syurui2(k) = Syurui(m)
                End If
            Else
                k = k + 1
                For z = 1 To 17
                    Tmptbl(k, z) = meisai(m, z)
                Next
                keyvalue2(k) = keyvalue(m)
                Syurui2(k) = Syurui(m)
            End If
            ' This runs after every branch, so the type copied for row k always comes from
            ' Syurui(m).
            Syurui2(k) = Syurui(m)

        Next

        ' The rebuilt table replaces rows 1 to k, and Zan is reset from each row's column 9 so the
        ' second pass starts from the split quantities.
        j = k
        For m = 1 To j
            For z = 1 To 17
                meisai(m, z) = Tmptbl(m, z)
            Next
            keyvalue(m) = keyvalue2(m)
            Syurui(m) = Syurui2(m)
            If IsNumeric(meisai(m, 9)) Then
                Zan(m) = Integer.Parse(meisai(m, 9))
            Else
                DebugPrint("3.meisai(m, 9)=" & meisai(m, 9), "Log.txt")
                Zan(m) = 0
            End If

        Next


        fm = 0
        ' Second pass: fm is not advanced, because each round takes the smaller quantity from both
        ' rows and so zeroes at least one of them. If only the match ran out, the same fm is found
        ' again and paired with its next match. Example: 300 against 100 and then 500 leaves 0, 0
        ' and 300. A row with no match has its Zan zeroed.
        Do
            fm = FindNext1(Syurui, Zan, j, fm)
            If fm = 0 Then Exit Do
            fm1 = FindNext2(Syurui, keyvalue, Zan, j, fm)
            If fm1 > 0 Then
                If Zan(fm) < Zan(fm1) Then
                    fm2 = Zan(fm)
                Else
                    fm2 = Zan(fm1)
                End If
            Else
                fm2 = Zan(fm)
            End If
            Zan(fm) = Zan(fm) - fm2
            If fm1 > 0 Then Zan(fm1) = Zan(fm1) - fm2
        Loop

        For n As Integer = 1 To j
            For z = 1 To 19
                If z = 1 Then
                    kw(n + 1, z) = keyvalue(n)
                End If
                If z = 2 Then
                    kw(n + 1, z) = Zan(n).ToString
                End If

                If z >= 3 Then
                    kw(n + 1, z) = meisai(n, z - 2)
                End If
            Next
        Next

        ' From here errors go to L1, whose message reports the summary table instead of meisai.
        On Error GoTo L1
        ReDim ms(10000)
        h = 0
        k0 = 0
        aa = 0

        For m = 1 To j

            ' Only Syurui 1 rows with quantity left after the second pass become summary rows in
            ' Hoyutbl.
            If Syurui(m) = 1 And Zan(m) > 0 Then

                aa = 0
                ' For column 12 "1" rows, the open quantity is added to an earlier summary row
                ' with the same key in ms; h is 0 only until the first summary row exists.
                If meisai(m, 12) = "1" And h > 0 Then
                    For h = 1 To k0
                        If ms(h) = keyvalue(m) Then
                            If IsNumeric(Hoyutbl(h, 9)) Then
                                Hoyutbl(h, 9) = (Integer.Parse(Hoyutbl(h, 9)) + Zan(m)).ToString
                            Else
                                DebugPrint("Hoyutbl(h, 9)=" & Hoyutbl(h, 9), "Log.txt")
                                Hoyutbl(h, 9) = (0 + Zan(m)).ToString
                            End If
                            aa = 1
                            Exit For
                        End If
                    Next
                End If
                If aa = 0 Then
                    ' A new summary row copies the row's identifying columns, blanks column 4 for
                    ' column 12 "1" rows and sets column 5 to "99999999". Because column 5 is then
                    ' non-empty, a later parse by the same rules gives the row Syurui 2.
                    h = k0 + 1
                    Hoyutbl(h, 1) = meisai(m, 1)
                    Hoyutbl(h, 2) = meisai(m, 2)
                    Hoyutbl(h, 3) = meisai(m, 3)
                    If meisai(m, 12) = "1" Then
                        Hoyutbl(h, 4) = ""
                    Else
                        Hoyutbl(h, 4) = meisai(m, 4)
                    End If
                    Hoyutbl(h, 5) = "99999999"
                    Hoyutbl(h, 6) = ""
                    Hoyutbl(h, 7) = meisai(m, 7)
                    Hoyutbl(h, 8) = meisai(m, 8)
                    Hoyutbl(h, 9) = Zan(m).ToString
                    Hoyutbl(h, 10) = meisai(m, 10)
                    Hoyutbl(h, 11) = ""
                    Hoyutbl(h, 12) = meisai(m, 12)
                    Hoyutbl(h, 13) = meisai(m, 13)
                    ms(h) = keyvalue(m)

                    k0 = h
                    aa = 0

                End If
            End If
        Next


        ' The k0 summary rows fill the top of meisai, including columns 14 to 17, which Hoyutbl
        ' never sets.
        For h = 1 To k0
            For z = 1 To 17
                meisai(h, z) = Hoyutbl(h, z)
            Next z
        Next h

        ' The rebuilt rows from Tmptbl follow below, shifted down by k0; they carry the quantities
        ' as split before the second pass.
        For m = j To 1 Step -1
            For z = 1 To 17
                meisai(m + k0, z) = Tmptbl(m, z)
            Next
        Next

        error_mess = ""
        PreMatching = True
        Exit Function
L0:
        ' The message adds the loop counters and the current quantity so the failing row can be
        ' found in Log.txt; the UBound check avoids a second error when m is past the first
        ' dimension.
        error_mess = Err.Description & " " & m.ToString & "/" & fm.ToString & "/" & fm1.ToString & "/" & j.ToString & "/" & fm2.ToString & "/" & z.ToString &
                     "/meisai(m, 9)=" & If(m <= UBound(meisai), meisai(m, 9), "")
        DebugPrint(error_mess, "Log.txt")
        PreMatching = False
        Exit Function
L1:
        error_mess = Err.Description & " " & m.ToString & "/" & fm.ToString & "/" & fm1.ToString & "/" & j.ToString & "/" & fm2.ToString & "/" & z.ToString &
                     "/Hoyutbl(h, 9)=" & If(h <= UBound(Hoyutbl), Hoyutbl(h, 9), "")
        DebugPrint(error_mess, "Log.txt")
        PreMatching = False
        Exit Function

    End Function
    ''' <summary>
    ''' Pairs Syurui 2 or 3 rows of meisai with later Syurui 1 rows of the same key, in row order,
    ''' and hands each pairing to PutOutTBL with a running idx. Rows are parsed by the same rules as
    ''' in PreMatching. aStart limits how far the scan goes, and errors are logged and returned in
    ''' error_mess.
    ''' </summary>
    Public Sub TradeMatching(ByVal meisai(,) As String, ByRef OutTbl(,) As String, ByVal aStart As Integer, ByVal aEnd As Integer, ByRef error_mess As String)
        Dim Syurui(10000) As Integer
        Dim keyvalue(10000) As String
        Dim Zan(10000) As Integer
        Dim z As Integer
        Dim j As Integer
        Dim m As Integer
        Dim k As Integer
        Dim m1 As Integer
        Dim fm As Integer
        Dim idx As Integer
        m = 0
        For m = 1 To 10000
            ' Each stage sets its own error handler, so the marker written to Log.txt shows where
            ' an error happened.
            On Error GoTo L0
            If meisai(m, 3) = "" Then
                ' Reaching the row with an empty column 3 switches the handler away from L0 before
                ' the loop ends; j is the count of filled rows.
                On Error GoTo L1
                j = m - 1
                Exit For
            End If
            If meisai(m, 5) = "" Then
                Syurui(m) = 1
            Else
                Syurui(m) = 2
            End If
            If meisai(m, 12) = "1" Then
                keyvalue(m) = Replace(meisai(m, 1) & meisai(m, 3) & meisai(m, 7) & meisai(m, 8), " ", "")
            Else
                keyvalue(m) = Replace(meisai(m, 1) & meisai(m, 2) & meisai(m, 3) & meisai(m, 7) & meisai(m, 8) & meisai(m, 4) & meisai(m, 10), " ", "")
            End If

            If IsNumeric(meisai(m, 9)) Then
                Zan(m) = Integer.Parse(meisai(m, 9))
            Else
                DebugPrint("meisai(m, 9)=" & meisai(m, 9), "Log.txt")
                Zan(m) = 0
            End If
        Next m

        k = 0
        Do
            On Error GoTo L2
            ' As in PreMatching's second pass, k is reused as the start, so a row that still has
            ' quantity is found again for its next match.
            k = FindNext1(Syurui, Zan, j, k)
            ' The scan stops when no further Syurui 2 or 3 row exists, or at the first one whose
            ' column 5 compares below aStart; the comparison is between strings and, under Option
            ' Compare Text, case-insensitive.
            If k = 0 Or meisai(k, 5) < aStart.ToString Then Exit Do
            m1 = FindNext2(Syurui, keyvalue, Zan, j, k)
            If m1 > 0 Then
                If Zan(k) < Zan(m1) Then
                    fm = Zan(k)
                Else
                    fm = Zan(m1)
                End If
            Else
                ' Without a match, the row's whole remaining quantity is reported, with m1 equal
                ' to 0.
                fm = Zan(k)
            End If
            On Error GoTo L3
            Zan(k) = Zan(k) - fm
            If m1 > 0 Then
                On Error GoTo L4
                Zan(m1) = Zan(m1) - fm
            End If
            z = Syurui(k)
            On Error GoTo L5
            ' idx counts pairings and is incremented before use, so the first pairing passes 1.
            idx = idx + 1

            PutOutTBL(meisai, k, m1, fm, OutTbl, idx)


        Loop
        error_mess = ""
        Exit Sub
L0:
        error_mess = Err.Description
        DebugPrint(error_mess, "Log.txt")
        DebugPrint("err1", "Log.txt")
        Exit Sub
L1:
        error_mess = Err.Description
        DebugPrint("err2", "Log.txt")
        Exit Sub
L2:
        error_mess = Err.Description
        DebugPrint("err3", "Log.txt")
        Exit Sub
L3:
        error_mess = Err.Description
        DebugPrint("err4", "Log.txt")
        Exit Sub
L4:
        error_mess = Err.Description
        DebugPrint("err5", "Log.txt")
L5:
        error_mess = Err.Description
        DebugPrint("err5", "Log.txt")
    End Sub


    ''' <summary>
    ''' Returns the first row from m0 to mmax, inclusive, that has Syurui 2 or 3 and positive Zan,
    ''' or 0 if there is none. Starting at 0 works because both callers leave Syurui(0) at 0.
    ''' </summary>
    Public Function FindNext1(ByVal Syurui() As Integer, ByVal Zan() As Integer, ByVal mmax As Integer, ByVal m0 As Integer) As Integer
        Dim m As Integer
        FindNext1 = 0

        For m = m0 To mmax
            If (Syurui(m) = 2 Or Syurui(m) = 3) And Zan(m) > 0 Then
                FindNext1 = m
                Exit For
            End If
        Next

        Exit Function
    End Function
    ''' <summary>
    ''' Returns the first row from m1 to mmax with Syurui 1, the same key as row m1 and positive
    ''' Zan, or 0 if there is none. When called after FindNext1, row m1 is Syurui 2 or 3, so only
    ''' later rows can match.
    ''' </summary>
    Public Function FindNext2(ByVal Syurui() As Integer, ByVal keyvalue() As String, ByVal Zan() As Integer, ByVal mmax As Integer, ByVal m1 As Integer) As Integer
        Dim m As Integer
        FindNext2 = 0
        For m = m1 To mmax
            If Syurui(m) = 1 And keyvalue(m) = keyvalue(m1) And Zan(m) > 0 Then
                FindNext2 = m
                Exit For
            End If
        Next

        Exit Function
    End Function

End Module
