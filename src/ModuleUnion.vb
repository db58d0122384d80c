' Tick-price and order-text helpers on one tiered price-step table. Step sizes are 1 below 3000, 5
' below 5000, and so on up to 100000 at 50000000 and above. TALBEVO_TICK returns the step for a
' price, and TALBEVO_TICKPRICE walks a price a number of steps up or down. TALBEVO_PRICENORMAL
' rounds a price up onto its step grid. TALBEVO_TICKRANGE uses the last two to count the steps
' between two prices. The Conv functions map loose market, trade-type, execution-condition and
' order-type wording onto fixed codes, and Check基本情報 guards a shared busy flag. Option Compare
' Text makes every = and InStr test here case-insensitive, so "ifd" or "Q" match their upper-case
' forms.
Option Compare Text
Option Explicit On


Partial Module ModuleUnion

    ''' <summary>
    ''' Busy flag read and set by Check基本情報. While it is True, that check refuses to start another
    ''' run.
    ''' </summary>
    Public g_is_exec As Boolean                     'Trueの時に処理中　モジュール間で変数を共有
#Region "TALBEVO_FUNCTION COLLECTION"
    ''' <summary>
    ''' Returns aValue moved by aLevel ticks: up when aLevel is positive, down when negative, and
    ''' unchanged when aLevel is zero. The step size is looked up again on each tick, and the result
    ''' never goes below zero.
    ''' </summary>
    Function TALBEVO_TICKPRICE(ByVal aValue As Long, ByVal aLevel As Long) As Long
        '刻み幅だけ値段を変える

        If aLevel = 0 Then GoTo CLEANUP
        Dim idou As Long
        Dim band As Long
        idou = 1
        If aLevel < 0 Then
            idou = -1
        End If

        ' The direction is already held in idou, so from here on the loop only counts down the
        ' magnitude.
        aLevel = Math.Abs(aLevel)
        Do
            If aLevel <= 0 Then Exit Do
            aLevel = aLevel - 1
            ' The band is chosen on every step, so a move that crosses a boundary switches step
            ' size partway. A step down takes the band of the price just below, since a boundary
            ' price belongs to the lower band. Example: 2998 up 3 ticks gives 2999, 3000, 3005;
            ' 3005 down 2 ticks gives 3000, 2999.
            band = If(idou < 0, aValue - 1, aValue)
            If band < 3000 Then
                aValue = aValue + 1 * idou
            ElseIf band < 5000 Then
                aValue = aValue + 5 * idou
            ElseIf band < 30000 Then
                aValue = aValue + 10 * idou
            ElseIf band < 50000 Then
                aValue = aValue + 50 * idou
            ElseIf band < 300000 Then
                aValue = aValue + 100 * idou
            ElseIf band < 500000 Then
                aValue = aValue + 500 * idou
            ElseIf band < 3000000 Then
                aValue = aValue + 1000 * idou
            ElseIf band < 5000000 Then
                aValue = aValue + 5000 * idou
            ElseIf band < 30000000 Then
                aValue = aValue + 10000 * idou
            ElseIf band < 50000000 Then
                aValue = aValue + 50000 * idou
            Else
                aValue = aValue + 100000 * idou
            End If
            ' Going below zero clamps the price to 0 and drops any remaining ticks. Example: 1
            ' down 3 ticks gives 0, then -1, which is clamped to 0 and stops.
            If aValue < 0 Then
                aValue = 0
                Exit Do
            End If
        Loop

CLEANUP:
        Return aValue
    End Function

    ''' <summary>
    ''' Counts the ticks between two prices; the result is zero or positive whatever their order.
    ''' Both prices are first rounded onto the grid. Then the lower one is walked up one more tick
    ''' per pass until it reaches or passes the higher one. Example: 2998 and 3005 test 2999, 3000
    ''' and 3005, so the result is 3.
    ''' </summary>
    Function TALBEVO_TICKRANGE(ByVal aValue As Long, ByVal bValue As Long) As Long
        Dim aPrice As Long
        Dim bPrice As Long
        Dim i As Long

        aPrice = TALBEVO_PRICENORMAL(aValue)
        bPrice = TALBEVO_PRICENORMAL(bValue)

        If aPrice = bPrice Then
            i = 0
        ElseIf aPrice < bPrice Then
            i = 1
            ' Each pass recomputes the walk from aPrice with a larger i rather than stepping from
            ' the last result.
            Do While bPrice > TALBEVO_TICKPRICE(aPrice, i)
                i = i + 1
            Loop
        ElseIf aPrice > bPrice Then
            i = 1
            Do While aPrice > TALBEVO_TICKPRICE(bPrice, i)
                i = i + 1
            Loop
        End If
        Return i
    End Function

    ''' <summary>
    ''' Rounds up to the next multiple of the step for the band the unrounded value falls in. Values
    ''' below 3000, negatives included, are returned as they are. Example: 3001 gives (3001+4)\5*5 =
    ''' 3005, and 4999 gives 5000.
    ''' </summary>
    Function TALBEVO_PRICENORMAL(ByVal aValue As Long) As Long
        'おおよそ正規の値段

        If aValue < 3000 Then
        ElseIf aValue < 5000 Then
            aValue = ((aValue + (5 - 1)) \ 5) * 5
        ElseIf aValue < 30000 Then
            aValue = ((aValue + (10 - 1)) \ 10) * 10
        ElseIf aValue < 50000 Then
            aValue = ((aValue + (50 - 1)) \ 50) * 50
        ElseIf aValue < 300000 Then
            aValue = ((aValue + (100 - 1)) \ 100) * 100
        ElseIf aValue < 500000 Then
            aValue = ((aValue + (500 - 1)) \ 500) * 500
        ElseIf aValue < 3000000 Then
            aValue = ((aValue + (1000 - 1)) \ 1000) * 1000
        ElseIf aValue < 5000000 Then
            aValue = ((aValue + (5000 - 1)) \ 5000) * 5000
        ElseIf aValue < 30000000 Then
            aValue = ((aValue + (10000 - 1)) \ 10000) * 10000
        ElseIf aValue < 50000000 Then
            aValue = ((aValue + (50000 - 1)) \ 50000) * 50000
        Else
            aValue = ((aValue + (100000 - 1)) \ 100000) * 100000
        End If
        Return aValue
    End Function

    Function TALBEVO_CUTKABU(ByVal aValue As Long) As Long
        '売買高・取引株数「15,000株」などは、想定外の誤動作を避けるため、いったん数値のみにクイックコンバートする

        Dim t_left As String
        Dim t_right As String
        ' Takes the first and last characters of the value's text form. When they are a sign and
        ' 株, the characters between them are kept, commas are removed and the rest is parsed.
        t_left = Left(aValue.ToString(), 1)
        t_right = Right(aValue.ToString(), 1)

        If (t_left = "+" Or t_left = "-") AndAlso t_right = "株" Then
            aValue = Int32.Parse(Replace(Mid(aValue.ToString(), 2, Len(aValue.ToString()) - 2), ",", ""))
        End If
        Return aValue
    End Function

    ''' <summary>
    ''' Step size for a price. A boundary price takes the upper band's step, so TALBEVO_TICK(3000)
    ''' is 5, not 1.
    ''' </summary>
    Function TALBEVO_TICK(ByVal aValue As Long) As Long
        '刻み幅

        If aValue < 3000 Then
            TALBEVO_TICK = 1
        ElseIf aValue < 5000 Then
            TALBEVO_TICK = 5
        ElseIf aValue < 30000 Then
            TALBEVO_TICK = 10
        ElseIf aValue < 50000 Then
            TALBEVO_TICK = 50
        ElseIf aValue < 300000 Then
            TALBEVO_TICK = 100
        ElseIf aValue < 500000 Then
            TALBEVO_TICK = 500
        ElseIf aValue < 3000000 Then
            TALBEVO_TICK = 1000
        ElseIf aValue < 5000000 Then
            TALBEVO_TICK = 5000
        ElseIf aValue < 30000000 Then
            TALBEVO_TICK = 10000
        ElseIf aValue < 50000000 Then
            TALBEVO_TICK = 50000
        Else
            TALBEVO_TICK = 100000
        End If

        ' Negative prices fall into the first branch above, and this line overrides that step to
        ' 0.
        If aValue < 0 Then TALBEVO_TICK = 0
    End Function
    ''' <summary>
    ''' Branches are tested in order and the first match wins. Input that matches none is returned
    ''' unchanged.
    ''' </summary>
    Function ConvMarketCode(ByVal aMarket As String) As String
        '東証→"t",大証→"o",JQ→"q",名証→"n"へ変換する

        ConvMarketCode = aMarket

        If InStr(aMarket, "東証") Or aMarket = "マザーズ" Or aMarket = "ﾏｻﾞｰｽﾞ" Or LCase(aMarket) = "t" Then
            ConvMarketCode = "t"
        ElseIf InStr(aMarket, "大証") Or LCase(aMarket) = "o" Then
            ConvMarketCode = "o"
        ElseIf LCase(aMarket) = "jasdaq" Or InStr(LCase(aMarket), "jq") > 0 Or LCase(aMarket) = "q" Or InStr(aMarket, "ジャスダック") > 0 Or InStr(aMarket, "ｼﾞｬｽﾀﾞｯｸ") > 0 Then
            ConvMarketCode = "q"
        ElseIf InStr(aMarket, "名証") Or LCase(aMarket) = "n" Then
            ConvMarketCode = "n"
        ElseIf LCase(aMarket) = "福証" Or LCase(aMarket) = "f" Then
            ConvMarketCode = "f"
        ElseIf LCase(aMarket) = "札証" Or LCase(aMarket) = "s" Then
            ConvMarketCode = "s"
        End If
    End Function


    ''' <summary>
    ''' An empty or Nothing value gives "". Wording that matches no branch is returned unchanged.
    ''' Because branches are tested in order, text containing both 一般 and 日計 becomes 無期限.
    ''' </summary>
    Function Conv取引区分(ByVal a取引区分 As String) As String

        Conv取引区分 = a取引区分

        If IsNothing(a取引区分) Or a取引区分 = "" Then
            Conv取引区分 = ""
        ElseIf a取引区分 = "現物" Then
            Conv取引区分 = "現物"
        ElseIf InStr(a取引区分, "無期限") Or InStr(a取引区分, "一般") Then
            Conv取引区分 = "無期限"
        ElseIf InStr(a取引区分, "日計") Then
            Conv取引区分 = "1日"
        ElseIf InStr(a取引区分, "1日") Or InStr(a取引区分, "１日") Or InStr(a取引区分, "一日") Then
            Conv取引区分 = "1日"
        ElseIf a取引区分 = "制度" Or a取引区分 = "信用" Or InStr(a取引区分, "6ヶ月") Or InStr(a取引区分, "６ヶ月") Or InStr(a取引区分, "６ケ月") Or InStr(a取引区分, "6ヵ月") Or InStr(a取引区分, "６カ月") Then
            Conv取引区分 = "制度"
        ElseIf InStr(a取引区分, "14日") Or InStr(a取引区分, "１４日") Then
            Conv取引区分 = "14日"
        End If

    End Function


    Function Conv執行条件(ByVal a執行条件 As String, ByVal aConvNoChar As Boolean) As String

        ' Everything is first made full-width and upper-case, so the replacements below only need
        ' full-width patterns.
        a執行条件 = UCase(StrConv(a執行条件, vbWide))
        Conv執行条件 = a執行条件
        ' An empty condition becomes 成行 only when aConvNoChar is True; otherwise it stays "".
        If aConvNoChar And (a執行条件 = "") Then
            a執行条件 = "成行"
        Else
            ' The replacements run in sequence, each on the previous result. Example: 引け成り行き
            ' becomes 引け成行き, then 引け成行, then 引成行, then 引成.
            a執行条件 = Replace(a執行条件, "成り", "成")
            a執行条件 = Replace(a執行条件, "行き", "行")
            a執行条件 = Replace(a執行条件, "寄り", "寄")
            a執行条件 = Replace(a執行条件, "付き", "付")
            a執行条件 = Replace(a執行条件, "引け", "引")
            a執行条件 = Replace(a執行条件, "指し", "指")
            a執行条件 = Replace(a執行条件, "寄付", "寄")
            a執行条件 = Replace(a執行条件, "消し", "消")
            a執行条件 = Replace(a執行条件, "寄付き", "寄")
            a執行条件 = Replace(a執行条件, "引成行", "引成")
            a執行条件 = Replace(a執行条件, "寄成行", "寄成")
            a執行条件 = Replace(a執行条件, "引指値", "引指")
            a執行条件 = Replace(a執行条件, "寄指値", "寄指")
            a執行条件 = Replace(a執行条件, "終日", "指値")
            a執行条件 = Replace(a執行条件, "指成", "不成")
            a執行条件 = Replace(a執行条件, "ツイン", "Ｗ")
            a執行条件 = UCase(a執行条件)
        End If
        ' A bare 指, for example left by 指し, is widened back to 指値.
        If a執行条件 = "指" Then a執行条件 = "指値"
        If InStr(a執行条件, "逆指値") > 0 Then a執行条件 = Replace(a執行条件, "逆指値", "逆指")
        If a執行条件 = "日計" Then a執行条件 = "日計り"
        If InStr(a執行条件, "強制") > 0 Then a執行条件 = Replace(a執行条件, "強制", "")
        Return a執行条件
    End Function
    ''' <summary>
    ''' Trims the input and accepts half or full-width IFDO, IFD and OCO. A blank value gives "" and
    ''' any other text gives ERROR.
    ''' </summary>
    Function Conv注文種別(ByVal a注文種別 As String) As String
        Dim 注文種別2 As String
        注文種別2 = Trim(a注文種別)

        Conv注文種別 = ""
        If 注文種別2 = "IFDO" Or 注文種別2 = "ＩＦＤＯ" Then
            Conv注文種別 = "IFDO"
        ElseIf 注文種別2 = "IFD" Or 注文種別2 = "ＩＦＤ" Then
            Conv注文種別 = "IFD"
        ElseIf 注文種別2 = "OCO" Or 注文種別2 = "ＯＣＯ" Then
            Conv注文種別 = "OCO"
        ElseIf 注文種別2 <> "" Then
            Conv注文種別 = "ERROR"
        End If
    End Function

#End Region

#Region "PARTS TICKER"
    Function Searchデータ開始列ラベル行() As Boolean
        Searchデータ開始列ラベル行 = True
    End Function


    Function Search状態列位置() As Boolean
        Search状態列位置 = False
    End Function

    Sub ListClear(ByVal is_head_erase As Boolean)
    End Sub

    Sub Excelを手前に設定()
    End Sub

    Sub Search基本情報位置()
    End Sub

    ''' <summary>
    ''' Busy guard. If the flag is already set, it passes 処理中です。 to DebugMsgBox and returns False
    ''' without touching the flag. Otherwise it sets the flag and returns True. IsNothing on a
    ''' Boolean is always False, so only the flag's value decides the outcome.
    ''' </summary>
    Function Check基本情報() As Boolean
        If Not IsNothing(g_is_exec) And g_is_exec = True Then
            DebugMsgBox("処理中です。", MsgBoxStyle.Exclamation, "")
            Return False
        End If
        g_is_exec = True
        Return True
    End Function

#End Region

End Module
