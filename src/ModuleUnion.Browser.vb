' Automates Internet Explorer's download notification bar and its dialogs, closes PDF viewer
' windows, turns HTML tables into arrays, and holds the module's shared browser state. The IE
' helpers find windows by class and title through Win32 calls. They fetch the bar's Active
' Accessibility object and hand it to the Click* methods, which press the first child button whose
' name matches. The timed helpers poll Environment.TickCount and set errsw to 1 on a timeout.
' close_PDF and EnumWindowCallBack share pdfsw to learn whether a pass closed anything, and
' GetTableCells1 relies on cutoff and GetText to fill a grid indexed from 1. Option Compare Text
' makes string =, Like and default InStr comparisons here case-insensitive, the button-name checks
' included.
Option Compare Text
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports System.Threading
Imports System.Windows.Forms.Application
Imports SHDocVw
Imports System.Environment
Imports Microsoft
Imports Newtonsoft.Json
Imports Newtonsoft
Imports Accessibility
Imports Microsoft.Office.Interop
Imports Microsoft.Web.WebView2.Core

Partial Module ModuleUnion

    ''' <summary>
    ''' Presses the bar's "ファイルを開く" (Open file) button without waiting for it. After a fixed 1 s
    ''' pause it looks up the notification bar under the IE window and the DirectUIHWND inside it,
    ''' asks oleacc for that window's client object (-4 is OBJID_CLIENT) and passes it to Clickopen.
    ''' Nothing here tells the caller whether a button was found. It ends with the shared
    ''' ClassBase.m_option_sleep pause.
    ''' </summary>
    Public Sub open_Dwnld(objIE As InternetExplorer, errsw As Integer, Optional intrvl As Integer = 10000)

        Dim hWnd As Integer, hWnd1 As Integer, hWnd2 As IntPtr
        Dim vch As Object

        hWnd = objIE.HWND
        Thread.Sleep(1000)
        hWnd1 = FindWindowEx(hWnd, 0, "Frame Notification Bar", vbNullString)

        hWnd2 = FindWindowEx(hWnd1, 0, "DirectUIHWND", vbNullString)
        vch = Nothing 'Object型の変数を用意
        AccessibleObjectFromWindow(hWnd2, -4, IID_Iaccessible, vch)
        ' vch stays Nothing when no accessible object came back; Clickopen is then skipped.
        If Not IsNothing(vch) Then

            Clickopen(vch)
        End If
        Threading.Thread.Sleep(ClassBase.m_option_sleep)
    End Sub


    ''' <summary>
    ''' Closes the download bar, or IE11's dialog, with WM_CLOSE once either shows up. errsw is 0 on
    ''' success and 1 when intrvl ms (default 10 s) pass first. The timeout returns early, so the
    ''' closing m_option_sleep pause runs only on success.
    ''' </summary>
    Public Sub close_Dwnld1(objIE As InternetExplorer, ByRef errsw As Integer, Optional intrvl As Integer = 10000)
        Dim hWnd As Integer
        Dim hWnd1 As Integer
        Dim sw As Integer
        Dim tm1 As Integer
        '全ダウンロード完了&開く動作が未実行(フレームバーがある)

        SetForegroundWindow(objIE.HWND) ' ウインドウ最前面（ウインドウをアクティブにする)
        hWnd = objIE.HWND
        sw = 0
        errsw = 0
        ' tm1 is the start tick; each pass compares the elapsed ms, TickCount - tm1, with intrvl.
        tm1 = Environment.TickCount
        ' The loop polls every 100 ms until the notification bar or an "Internet Explorer" dialog
        ' is found and sent WM_CLOSE (&H10), or intrvl milliseconds pass (errsw 1).
        Do While sw = 0
            If intrvl < Environment.TickCount - tm1 Then
                errsw = 1
                Return
            End If
            hWnd1 = FindWindowEx(hWnd, 0, "Frame Notification Bar", vbNullString)
            If hWnd1 <> 0 Then
                SendMessage(hWnd1, &H10, 0, 0)
                sw = 1
                Exit Do
            End If

            '新パターン[IE11]
            hWnd1 = FindWindow("#32770", "Internet Explorer")
            If hWnd1 <> 0 Then
                SendMessage(hWnd1, &H10, 0, 0)
                ' There is no Exit Do here, but sw = 1 still ends the loop, only after the 100 ms
                ' sleep.
                sw = 1
            End If
            Thread.Sleep(100)
        Loop

        Threading.Thread.Sleep(ClassBase.m_option_sleep)
    End Sub
    ''' <summary>
    ''' Waits up to intrvl ms (default 3 s) for a top-level dialog of the standard dialog class
    ''' #32770 titled "Internet Explorer". It asks the dialog to close with WM_SYSCOMMAND
    ''' (&amp;H112) SC_CLOSE (&amp;HF060), as the title-bar close button does. The loop stops on the
    ''' pass that finds it, so errsw 0 means a close was sent, not that the dialog is gone; errsw 1
    ''' means none appeared in time.
    ''' </summary>
    Public Sub Close_PopUp(objIE As InternetExplorer, ByRef errsw As Integer, Optional intrvl As Integer = 3000)
        Dim hWnd As IntPtr
        Dim tm1 As Integer
        Thread.Sleep(100)
        errsw = 0
        tm1 = Environment.TickCount
        Do While hWnd = 0
            If intrvl < Environment.TickCount - tm1 Then
                errsw = 1
                Return
            End If
            hWnd = FindWindow("#32770", "Internet Explorer")
            SendMessage(hWnd, &H112, &HF060, 0)
            Thread.Sleep(100)
        Loop
    End Sub
    ''' <summary>
    ''' Waits for the notification bar to exist under the IE window, then sends it WM_CLOSE
    ''' (&amp;H10); errsw becomes 1 on timeout (default 3 s). Application.DoEvents keeps the calling
    ''' thread's message queue served while it waits, and there is no sleep between lookups.
    ''' </summary>
    Public Sub Close_NoticeBar(objIE As InternetExplorer, ByRef errsw As Integer, Optional intrvl As Integer = 3000)
        ''通知バーの「閉じる」ボタン
        Dim hWnd As Long, hWnd1 As Long
        Dim tm1 As Integer

        errsw = 0
        hWnd = objIE.HWND ' IEのウィンドウハンドルを取得
        SetForegroundWindow(hWnd)
        tm1 = Environment.TickCount

        Do
            If intrvl < Environment.TickCount - tm1 Then
                errsw = 1
                Return
            End If
            Application.DoEvents()
            hWnd1 = FindWindowEx(hWnd, 0, "Frame Notification Bar", vbNullString)
        Loop While hWnd1 = 0

        SendMessage(hWnd1, &H10, &HF060, &H112)
        Thread.Sleep(ClassBase.m_option_sleep)
    End Sub

    ''' <summary>
    ''' Starts a new visible Excel instance through late-bound COM, adds a workbook and writes tbl
    ''' into startcell:endcell of its first sheet in one Range assignment. Element (0, 0) of the
    ''' array lands in startcell, so a grid filled from index 1, as GetTableCells1 fills it, shows
    ''' an empty first row and column. The workbook is left open and unsaved.
    ''' </summary>
    Public Sub ExcelOut(ByVal tbl(,) As String, ByVal startcell As String, ByVal endcell As String) 'ADD 2010/02/23

        '***********************************************************************************************
        Dim xlsApp As Excel.Application

        xlsApp = CreateObject("Excel.Application")
        xlsApp.Application.Workbooks.Add()
        xlsApp.Application.Visible = True

        Dim xlsWorksheet As Excel.Worksheet
        xlsWorksheet = xlsApp.ActiveWorkbook.Worksheets(1)

        xlsWorksheet.Range(startcell, endcell).Value = tbl
        '***********************************************************************************************

    End Sub

    ''' <summary>
    ''' Walks the direct children of acc and presses the first one named "ファイルを開く" (Open file)
    ''' through accDoDefaultAction on CHILDID_SELF (0), pausing 500 ms on both sides. With no
    ''' children, ReDim Button(-1) makes an empty array and the m &gt; 0 test skips
    ''' AccessibleChildren. When no child matches, nothing happens and the caller is not told.
    ''' </summary>
    Public Sub Clickopen(acc As IAccessible)
        Dim i, m As Long
        Dim Button1 As IAccessible
        Dim Button() As IAccessible

        ' ファイルを開く
        m = acc.accChildCount
        ReDim Button(m - 1)

        If m > 0 Then
            AccessibleChildren(acc, 0, m, Button, 0)  'IEの「ファイルを開く」ボタン(かボタン配列)を取得
            If Not IsNothing(Button) Then
                For i = LBound(Button) To UBound(Button)
                    Button1 = Button(i)
                    If Button1.get_accName(0) = "ファイルを開く" Then
                        Thread.Sleep(500)
                        Button1.accDoDefaultAction(0)
                        Thread.Sleep(500)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same walk as Clickopen, but it also detects the popup-blocker bar. errsw comes back 0
    ''' whether or not an Open file button was pressed. It comes back 2 when a child named "一度のみ許可"
    ''' (Allow once) comes first in child order; a message box asking the user to lift the block
    ''' precedes that, unless g_option_ダイアログ非表示 is True.
    ''' </summary>
    Public Sub Clickopen1(acc As IAccessible, ByRef errsw As Integer)
        Dim i, m As Long
        Dim Button1 As IAccessible
        Dim Button() As IAccessible

        ' ファイルを開く
        m = acc.accChildCount
        ReDim Button(m - 1)
        errsw = 0

        If m > 0 Then
            AccessibleChildren(acc, 0, m, Button, 0)  'IEの「ファイルを開く」ボタン(かボタン配列)を取得
            If Not IsNothing(Button) Then
                For i = LBound(Button) To UBound(Button)
                    Button1 = Button(i)
                    If Button1.get_accName(0) = "ファイルを開く" Then
                        Thread.Sleep(500)
                        Button1.accDoDefaultAction(0)
                        Thread.Sleep(500)
                        Exit For
                    ElseIf Button1.get_accName(0) = "一度のみ許可" Then
                        If g_option_ダイアログ非表示 = False Then
                            MsgBox("ポップアップがブロックされています。" + vbLf +
                               "IEのインターネットオプション>プライバシー＞ポップアップブロックをOFF" + vbLf +
                               "もしくはにてこのサイトを許可サイトに追加してから再試行してください。", vbMsgBoxSetForeground + vbCritical)

                        End If
                        errsw = 2
                        Exit Sub
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same walk and click as Clickopen.
    ''' </summary>
    Public Sub Clickopen_GMO(acc As IAccessible, sw As Integer)
        Dim i, m As Long
        Dim Button1 As IAccessible
        Dim Button() As IAccessible

        ' ファイルを開く
        m = acc.accChildCount
        ReDim Button(m - 1)

        If m > 0 Then
            AccessibleChildren(acc, 0, m, Button, 0)  'IEの「ファイルを開く」ボタン(かボタン配列)を取得
            If Not IsNothing(Button) Then
                For i = LBound(Button) To UBound(Button)
                    Button1 = Button(i)
                    If Button1.get_accName(0) = "ファイルを開く" Then
                        Thread.Sleep(500)
                        Button1.accDoDefaultAction(0)
                        Thread.Sleep(500)
                        sw = 2
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns the text of the n-th option in selectopt, with double quotes removed first; each
    ''' pass moves wich on to the next "&lt;option" tag and reads the text after its "&gt;". When a
    ''' pass comes back empty the loop stops and keeps the last non-empty text. Fewer than n options
    ''' therefore give the last one found, and none give "".
    ''' </summary>
    Public Function OptionValue(selectopt As String, n As Integer) As String
        Dim ich As Integer, wkopt As String, optionText As String, wich As Integer

        wkopt = trimx(Replace(selectopt, Chr(34), "", , , vbTextCompare), 1)

        wich = 1
        OptionValue = ""
        For ich = 1 To n
            optionText = cutoff(wkopt, "<option", ">", wich, wich, 0)
            If wich > 0 Then
                optionText = cutoff(wkopt, ">", "<", wich - 1, wich, 0)
            End If
            If optionText = "" Then Exit For
            OptionValue = optionText
        Next

    End Function
    ''' <summary>
    ''' Writes a tab-separated failure record into OUT状態 and shows the same details through
    ''' DebugMsgBox. classId keeps the "izaorder.Class" prefix and reverses what follows it, so
    ''' "izaorder.ClassAbc" gives "izaorder.ClasscbA". class_name must be at least as long as that
    ''' prefix; a shorter one gives Right a negative length, and Right throws ArgumentException.
    ''' </summary>
    Public Sub PutErrorMessage(class_name As String, func_name As String, last_mess As String, err_mess As String, ByRef OUT状態 As String)
        Dim classId As String

        classId = "izaorder.Class" + StrReverse(Right(class_name, class_name.Length - "izaorder.Class".Length))
        OUT状態 = "失敗(システムエラー)" + classId + Chr(9) + func_name + Chr(9) + last_mess + Chr(9) + err_mess 'クラス名id,メソッド名,エラー設置
        DebugMsgBox("エラーが発生しました。" + vbCrLf +
                     "2-3回再度実行すると解決する場合がありますのでお試し下さい。" + vbCrLf +
                     "何度も同じ場所でエラーになる場合はHPで詳細を確認してください。" + vbCrLf +
                     "HP URL" + vbTab + "https://help.example/manual" + vbCrLf + vbCrLf +
                     "------------" + vbCrLf +
                     "クラス" + vbTab + classId + vbCrLf +
                     "メソッド" + vbTab + func_name + vbCrLf +
                     "場所" + vbTab + last_mess + vbCrLf +
                     "エラー内容" + vbTab + err_mess + vbCrLf +
                     "------------" + vbCrLf + vbCrLf +
                     "この文章はCtrl+Cキーでコピーしてメモ帳等に貼り付けできます。" + vbCrLf, vbMsgBoxSetForeground + vbCritical + vbQuestion, "")

    End Sub

    ''' <summary>
    ''' Integer.Parse cannot read ",", so every call ends in a FormatException.
    ''' </summary>
    Public Sub errgen()
        Dim ich As Integer
        ich = Integer.Parse(",")
    End Sub

    ''' <summary>
    ''' Same child walk as Clickopen, pressing the first child named "保存" (Save) instead.
    ''' </summary>
    Public Sub ClickPreserve(acc As IAccessible)
        Dim i, m As Long
        Dim Button1 As IAccessible
        Dim Button() As IAccessible

        m = acc.accChildCount
        ReDim Button(m - 1)
        If m > 0 Then
            AccessibleChildren(acc, 0, m, Button, 0)
            If Not IsNothing(Button) Then
                For i = LBound(Button) To UBound(Button)
                    Button1 = Button(i)
                    If Button1.get_accName(0) = "保存" Then
                        Thread.Sleep(500)
                        Button1.accDoDefaultAction(0)
                        Thread.Sleep(500)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub


    ' レジストリからIEの Version 情報を取得
    Public Function GetIEVersion() As Integer
        Dim ieVersion As String
        Dim pos As Integer
        Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Internet Explorer")
            ' svcVersion is preferred; If(a, b) falls back to Version only when svcVersion is
            ' missing.
            ieVersion = If(regKey.GetValue("svcVersion"), regKey.GetValue("Version"))
            ' The major version is the text before the first ".", used only when at least two
            ' characters precede it. "11.0.9600" has pos 3 and gives 11, while "9.11.9600" (pos 2)
            ' or a missing value (InStr gives 0) gives 0.
            pos = InStr(ieVersion, ".")
            If pos > 2 Then
                GetIEVersion = Integer.Parse(ieVersion.Substring(0, pos - 1))
            Else
                GetIEVersion = 0
            End If
        End Using
    End Function

    ''' <summary>
    ''' Closes each top-level window whose title contains ".pdf". When no such window exists, m
    ''' never becomes 1, so the loop runs for the full intrvl (default 10 s).
    ''' </summary>
    Public Sub close_PDF(Optional intrvl As Integer = 10000)
        Dim m As Integer
        Dim tm1 As Integer
        m = 0
        tm1 = Environment.TickCount
        ' Windows are enumerated every 100 ms until at least one ".pdf" window has been closed and
        ' a later pass finds none left, or intrvl milliseconds pass.
        Do
            ' pdfsw is reset before each pass so it reflects only this pass, while m latches the
            ' first pass that closed a window.
            pdfsw = 0
            EnumWindows(AddressOf EnumWindowCallBack, IntPtr.Zero)
            If pdfsw = 1 Then m = 1
            If intrvl < Environment.TickCount - tm1 Then Exit Do
            Thread.Sleep(100)
        Loop Until m = 1 And pdfsw = 0
    End Sub
    ''' <summary>
    ''' EnumWindows calls this once per top-level window. A window whose title contains ".pdf" in
    ''' any letter case gets WM_CLOSE (&amp;H10), and the shared pdfsw is set to 1.
    ''' </summary>
    Public Function EnumWindowCallBack(ByVal hWnd As IntPtr, ByVal lparam As IntPtr) As Boolean
        ' ウィンドウタイトル文字列の長さを取得する
        Dim titleLength As Integer
        titleLength = GetWindowTextLength(hWnd)

        ' タイトル文字列が存在するウィンドウかどうか調べる
        If 0 < titleLength Then
            ' タイトル文字列を格納するための領域を確保
            Dim title As New System.Text.StringBuilder(titleLength + 1)
            ' ウィンドウタイトル文字列を取得する
            GetWindowText(hWnd, title, title.Capacity)
            If InStr(title.ToString, ".pdf", vbTextCompare) > 0 Then

                SendMessage(hWnd, &H10, 0, 0)            'タイトルバーの×の値
                pdfsw = 1

            End If
        End If

        ' 列挙を継続する
        Return True
    End Function
    ''' <summary>
    ''' Watches for intrvl ms (default 1 s) for IE's popup-blocker bar. It returns 1 as soon as the
    ''' bar's accessible children include one named "一度のみ許可" (Allow once), after a message box that
    ''' g_option_ダイアログ非表示 does not suppress; otherwise it returns 0 once the time is up. The body
    ''' runs at least once, and there is no pause between passes while no bar exists.
    ''' </summary>
    Function Check_POPUP(objIE As SHDocVw.InternetExplorer, Optional intrvl As Integer = 1000) As Integer
        Dim tm1 As Integer, err As Integer, hWnd1 As Integer, hWnd2 As IntPtr, hWnd As Integer
        Dim acc As IAccessible, vch As Object
        Dim i, m As Long
        Dim Button() As IAccessible
        err = 0
        tm1 = Environment.TickCount()
        hWnd = objIE.HWND
        Do
            hWnd1 = FindWindowEx(hWnd, 0, "Frame Notification Bar", vbNullString)
            If hWnd1 <> 0 Then
                System.Threading.Thread.Sleep(100)

                hWnd2 = FindWindowEx(hWnd1, 0, "DirectUIHWND", vbNullString)
                vch = Nothing 'Object型の変数を用意
                AccessibleObjectFromWindow(hWnd2, -4, IID_Iaccessible, vch)
                ' acc takes the object in vch so its IAccessible members can be called on it.
                acc = vch
                If Not IsNothing(vch) Then
                    'ファイルを開く

                    m = acc.accChildCount
                    ReDim Button(m - 1)

                    If m > 0 Then
                        AccessibleChildren(acc, 0, m, Button, 0)  'IEの「ファイルを開く」ボタン(かボタン配列)を取得
                        If Not IsNothing(Button) Then
                            For i = LBound(Button) To UBound(Button)
                                If Button(i).get_accName(0) = "一度のみ許可" Then
                                    err = 1
                                    MsgBox("ポップアップがブロックされています。" + vbLf +
                                               "IEのインターネットオプション>プライバシー＞ポップアップブロックをOFF" + vbLf +
                                               "もしくはにてこのサイトを許可サイトに追加してから再試行してください。", vbMsgBoxSetForeground + vbCritical)
                                    Return err
                                End If
                            Next
                        End If
                    End If

                End If
            End If

        Loop While intrvl >= Environment.TickCount - tm1

        Return err
    End Function

    ''' <summary>
    ''' True when the trimmed keyword occurs anywhere in html after ConvHTML's three replacements.
    ''' The test uses Like, so *, ?, # and [ ] in keyword act as pattern characters, and Option
    ''' Compare Text makes it case-insensitive. Example: `&lt;a class=\"x\"&gt;` becomes `&lt;a
    ''' class=x&gt;`, which matches the keyword "class=x".
    ''' </summary>
    Public Function CompareHTML(html As Object, keyword As Object) As Boolean
        html = Replace(CStr(html), "\""", "", , , vbTextCompare)
        html = Replace(html, "\n", "", , , vbTextCompare)
        html = Replace(html, "\u003C", "<", , , vbTextCompare)
        If html Like "*" + Trim(keyword) + "*" Then
            CompareHTML = True
        Else
            CompareHTML = False
        End If
    End Function
    Public Function ConvHTML(html As Object) As String
        html = Replace(CStr(html), "\""", "", , , vbTextCompare)
        html = Replace(html, "\n", "", , , vbTextCompare)
        html = Replace(html, "\u003C", "<", , , vbTextCompare)
        Return html
    End Function

    ''' <summary>
    ''' Runs IE's ClearMyTracksByProcess through RunDll32 with no window and blocks until that
    ''' process exits, so the caller goes on only after clearing ends. With aキャッシュクリア False it does
    ''' nothing.
    ''' </summary>
    Public Sub CacheClear(aキャッシュクリア As Boolean)

        Dim startInfo As New ProcessStartInfo
        'キャッシュのクリア
        If aキャッシュクリア = True Then
            DebugPrint("OrderEntry   キャッシュクリア00", "Log.txt")

            startInfo.FileName = "RunDll32"
            startInfo.Arguments = "InetCpl.cpl,ClearMyTracksByProcess 9" '9 キャッシュ 2 履歴
            startInfo.CreateNoWindow = True
            startInfo.UseShellExecute = False

            Using p As Process = Process.Start(startInfo)
                p.WaitForExit()
            End Using

        End If
    End Sub


    ''' <summary>
    ''' Builds a script without running it. The script's value, the final "i;", is the index among
    ''' all elements of tag of the (n+1)-th one whose innerText equals txt exactly, or -1 when there
    ''' are fewer matches. Example: "OK" cells at indices 2, 5 and 9 with n 1 give 5. no=='1'
    ''' compares a number with a string, which JavaScript's loose == converts.
    ''' </summary>
    Function GetTagNoByText(tag As String, txt As String, Optional n As Integer = 0) As String
        Dim buf As StringBuilder = New StringBuilder()
        buf.AppendLine("sw=0;no=-1;")
        buf.AppendLine("for (i = 0; i < document.getElementsByTagName('" + tag + "').length; i++)")
        buf.AppendLine("{")
        buf.AppendLine("    e=document.getElementsByTagName('" + tag + "')[i];")
        buf.AppendLine("    if(e.innerText=='" + txt + "') {")
        buf.AppendLine("        no=no+1;")
        buf.AppendLine("        if(no=='" & n & "') {")
        buf.AppendLine("            sw=1;break;")
        buf.AppendLine("        }")
        buf.AppendLine("    }")
        buf.AppendLine("}")
        buf.AppendLine("if(sw==0) {i=-1;}")
        buf.AppendLine("i;")
        Return buf.ToString()
    End Function

    ''' <summary>
    ''' Parses table markup into a grid: TDtext(r, c) gets the visible text of the cell at row r and
    ''' column c, both from 1, and TDalt(r, c) the value after attr (alt= by default); imax gets the
    ''' number of rows. Spans are laid out as rendered, so each cell sits under its visual column.
    ''' Both arrays must cover every row and spanned column, or an index past their bounds throws,
    ''' and TDalt must be at least as large as TDtext. TDalt is ByVal, but it is an array reference,
    ''' so the writes land in the caller's array.
    ''' </summary>
    Public Sub GetTableCells1(tbl As String, ByRef TDtext(,) As String, ByVal TDalt(,) As String, ByRef imax As Integer, Optional attr As String = "alt=") 'ADD 2010/01/21

        Dim TR As String, TRsw As Integer, TDsw As Integer, TD As String
        Dim TRtop As Integer, TRend As Integer, TDtop As Integer, TDend As Integer
        Dim TRi As Integer, TDj As Integer, z As Integer, wcount As Integer, colvalue As Integer, rowvalue As Integer, W As Integer, L As Integer

        '*****************************************************************************
        For TRi = 1 To TDtext.GetLength(0) - 1
            For TDj = 1 To TDtext.GetLength(1) - 1
                TDtext(TRi, TDj) = ""
                TDalt(TRi, TDj) = ""
            Next
        Next

        ' Header cells are renamed so the cell search takes TH and TD alike.
        tbl = Replace(tbl, "<TH", "<TD", , , vbTextCompare)
        tbl = Replace(tbl, "<th", "<td", , , vbTextCompare)
        tbl = Replace(tbl, "</TH", "</TD", , , vbTextCompare)
        tbl = Replace(tbl, "</th", "</td", , , vbTextCompare)
        TRsw = 1
        TRi = 0
        Do While True
            ' Each pass takes the next "<TR" … "/TR>" block from TRsw on. A TRend of 0 means no
            ' further row, and that is the method's only exit.
            TR = cutoff(tbl, "<TR", "/TR>", TRsw, TRtop, TRend)
            If TRend = 0 Then
                imax = TRi
                Return
            End If
            TRi = TRi + 1
            TRsw = TRend
            TDsw = 1


            TDj = 1
            ' Before each real cell, positions claimed by a span are passed over. A "↓↓↓" from a
            ' rowspan takes the text of the cell above, which for a three-row span was itself
            ' copied. A "→→→" from a colspan is skipped and stays in the output.
            Do
redo:
                If TDtext(TRi, TDj) = "↓↓↓" Then
                    TDtext(TRi, TDj) = TDtext(TRi - 1, TDj)
                    TDj = TDj + 1
                    GoTo redo

                ElseIf TDtext(TRi, TDj) = "→→→" Then
                    TDj = TDj + 1
                    GoTo redo

                End If

                TD = cutoff(TR, "<TD", "/TD>", TDsw, TDtop, TDend)

                If TDend = 0 Then Exit Do
                TDsw = TDend
                TDtext(TRi, TDj) = GetText(TD)
                ' The attribute value is taken from after attr up to ">", with quotes removed and
                ' cut at the first space. `<a href="/p?id=5" target=_blank>` gives /p?id=5.
                TDalt(TRi, TDj) = Replace(cutoff(TD, attr, ">", 1, 0, 0), Chr(34), "", , , vbTextCompare)
                If InStr(TDalt(TRi, TDj), " ", vbTextCompare) > 0 Then
                    TDalt(TRi, TDj) = cutoff(TDalt(TRi, TDj), "", " ", 1, 0, 0)
                End If

                ' The count is the two characters after "colspan=", without quotes and ">",
                ' trimmed and converted implicitly to Integer. colspan="3"> gives 3, so a cell at
                ' column 2 marks columns 3 and 4 and the next cell goes to column 5. Only two
                ' digits are read.
                colvalue = InStr(LCase(Replace(TD, Chr(34), "", , , vbTextCompare)), "colspan=")

                If colvalue > 0 Then
                    wcount = Trim(Replace(Mid(Replace(TD, Chr(34), "", , , vbTextCompare), colvalue + 8, 2), ">", "", , , vbTextCompare))
                    For W = TDj + 1 To TDj + wcount - 1
                        TDtext(TRi, W) = "→→→"
                    Next W
                Else
                    wcount = 1
                End If

                ' The same two-character read gives z. Rows TRi+1 to TRi+z-1 get "↓↓↓" in this
                ' column and "→→→" in the columns the colspan covers. rowspan=2 colspan=2 at (1,
                ' 1) marks (2, 1) "↓↓↓" and (2, 2) "→→→".
                rowvalue = InStr(LCase(Replace(TD, Chr(34), "", , , vbTextCompare)), "rowspan=")
                If rowvalue > 0 Then
                    z = Trim(Replace(Mid(Replace(TD, Chr(34), "", , , vbTextCompare), rowvalue + 8, 2), ">", "", , , vbTextCompare))

                    For W = TRi + 1 To TRi + z - 1
                        z = Trim(Replace(Mid(Replace(TD, Chr(34), "", , , vbTextCompare), rowvalue + 8, 2), ">", "", , , vbTextCompare))
                        TDtext(W, TDj) = "↓↓↓"

                        For L = TDj + 1 To TDj + wcount - 1
                            TDtext(W, L) = "→→→"
                        Next L
                    Next W

                End If
                TDj = TDj + wcount


            Loop
        Loop
    End Sub

    ''' <summary>
    ''' Creates view2's CoreWebView2 only when it does not exist yet. It awaits
    ''' EnsureCoreWebView2Async with the environment from CreateEnv, or with Nothing, which makes
    ''' the control use its default environment. view2.CoreWebView2 stays Nothing until this has
    ''' completed.
    ''' </summary>
    Public Async Function InitializeAsync() As Task
        If view2.CoreWebView2 Is Nothing Then
            Dim env As Object = CreateEnv()
            If env Is Nothing Then
                Await view2.EnsureCoreWebView2Async(Nothing)
            Else
                Await view2.EnsureCoreWebView2Async(CType(env, CoreWebView2Environment))
            End If
        End If
    End Function
    ' The window and browser control of the account that the running job works on (ClassBase.AssignForm).
    Public Form As System.Windows.Forms.Form
    Public view2 As Microsoft.Web.WebView2.WinForms.WebView2
    ' Status of the last step: 1 done, 8 timed out or failed.
    Public ReturnCd As Integer
    Public ErrCd As Integer
    ' 1 when the last DispatchBy* helper found and clicked its element.
    Public stat As Integer
    ' The href that GetHrefByText found, and the index that FindTagByText found.
    Public PUrl As String = ""
    Public TagNo As Integer
    Public tm As Long
    ''' <summary>
    ''' Set to 1 by EnumWindowCallBack when it closes a ".pdf" window and reset to 0 by close_PDF
    ''' before each enumeration pass.
    ''' </summary>
    Public pdfsw As Integer
    ' Clicks the element in e. It begins with ";" so that it also ends an element expression (QueryDispatch).
    Public Dispatch As String = ";var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);"

    ' Saved login names and passwords of CheckLogininfo, beside the g_*_tmp_* ones of ModuleUnion.TextAndMatching.vb.
    Public g_sbi_username As String, g_sbi_password As String,
        g_gmo_username As String, g_gmo_password As String,
        g_livestar_username As String, g_livestar_password As String,
        g_kabucom_username As String, g_kabucom_password As String,
        g_okasan_username As String, g_okasan_password As String,
        g_monex_username As String, g_monex_password As String,
        g_rakuten_username As String, g_rakuten_password As String,
        g_smbc_username As String, g_smbc_password As String,
        g_matsui_username As String, g_matsui_password As String,
        g_Nomura_username As String, g_Nomura_password As String,
        g_Daiwa_username As String, g_Daiwa_password As String,
        g_Mizuho_username As String, g_Mizuho_password As String,
        g_Ando_username As String, g_Ando_password As String,
        g_dmm_username As String, g_dmm_password As String,
        g_Iwai_username As String, g_Iwai_password As String,
        g_Tokai_username As String, g_Tokai_password As String,
        g_Tachibana_username As String, g_Tachibana_password As String
    ''' <summary>
    ''' When True, Clickopen1 skips its popup-blocker message box; Check_POPUP shows its box
    ''' regardless.
    ''' </summary>
    Public g_option_ダイアログ非表示 As Boolean

    ' Win32 calls of the Internet Explorer helpers.
    Public IID_Iaccessible As New Guid("618736E0-3C3D-11CF-810C-00AA00389B71")
    ''' <summary>
    ''' Searches the children of hWnd1 that follow hWnd2 (0 starts from the first) by class lpsz1
    ''' and title lpsz2, where a null title matches any; the result is 0 when none matches.
    ''' </summary>
    Declare Auto Function FindWindowEx Lib "user32" (hWnd1 As IntPtr, hWnd2 As IntPtr, lpsz1 As String, lpsz2 As String) As IntPtr
    Declare Auto Function FindWindow Lib "user32" (lpClassName As String, lpWindowName As String) As IntPtr
    Declare Auto Function SendMessage Lib "user32" (hWnd As IntPtr, wMsg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    Declare Function SetForegroundWindow Lib "user32" (hWnd As IntPtr) As Boolean
    ''' <summary>
    ''' Called here with dwId -4 (OBJID_CLIENT) and IID_Iaccessible, it puts the IAccessible of the
    ''' window's client area into ppvObject.
    ''' </summary>
    Declare Function AccessibleObjectFromWindow Lib "oleacc" (hwnd As IntPtr, dwId As Integer, ByRef riid As Guid, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppvObject As Object) As Integer
    ''' <summary>
    ''' Fills rgvarChildren with up to cChildren children of paccContainer, starting at iChildStart;
    ''' pcObtained receives how many were returned.
    ''' </summary>
    Declare Function AccessibleChildren Lib "oleacc" (paccContainer As IAccessible, iChildStart As Integer, cChildren As Integer, <Out> rgvarChildren As Object(), ByRef pcObtained As Integer) As Integer
    Declare Function EnumWindows Lib "user32" (lpEnumFunc As EnumWindowsDelegate, lParam As IntPtr) As Boolean
    Declare Auto Function GetWindowTextLength Lib "user32" (hWnd As IntPtr) As Integer
    ''' <summary>
    ''' Copies at most nMaxCount - 1 characters plus a terminating null, which is why
    ''' EnumWindowCallBack sizes its buffer at titleLength + 1.
    ''' </summary>
    Declare Auto Function GetWindowText Lib "user32" (hWnd As IntPtr, lpString As StringBuilder, nMaxCount As Integer) As Integer

    ''' <summary>Milliseconds since the system started, as winmm's timeGetTime gives them.</summary>
    Public Function timeGetTime() As UInteger
        ' The mask clears the sign bit, so CUInt never sees a negative tick count; the value
        ' therefore restarts from 0 about every 24.9 days (2^31 ms).
        Return CUInt(Environment.TickCount And &H7FFFFFFF)
    End Function

    ''' <summary>Nothing: InitializeAsync then starts the browser in its default environment.</summary>
    Public Function CreateEnv() As Object
        Return Nothing
    End Function

    ''' <summary>The visible text of a cell, from the markup between "&lt;TD" and "/TD&gt;": attributes and tags dropped.</summary>
    Public Function GetText(TD As String) As String
        ' Mid from just past the first ">" drops the opening tag's attributes. The optional ">" in
        ' the pattern also removes an unclosed "<" at the end, which is how a cell cut before
        ' "/TD>" ends: " class=a><b>12</b><" gives "12".
        Return Trim(System.Text.RegularExpressions.Regex.Replace(Mid(TD, InStr(TD, ">") + 1), "<[^>]*>?", ""))
    End Function

    ''' <summary>GetTableCells1 with the href of each cell's link in the second array.</summary>
    Public Sub GetTableCells(tbl As String, ByRef TDtext(,) As String, ByVal TDhref(,) As String, ByRef imax As Integer)
        GetTableCells1(tbl, TDtext, TDhref, imax, "href=")
    End Sub

    ''' <summary>A cell's text for a "label,value" or "code,status" line: line breaks, tabs and the spaces at both ends dropped.</summary>
    Public Function Trimt(s As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(s, "\\[nrt]|[\r\n\t]", "").Trim(" "c, "　"c)
    End Function

    ''' <summary>
    ''' Writes row idx of OutTbl for one pairing of TradeMatching: the closing row k in columns 1-17, its
    ''' opening row m1 (when there is one) in columns 18-34, and the paired quantity fm in the quantity
    ''' column (9) of both.
    ''' </summary>
    Public Sub PutOutTBL(meisai(,) As String, k As Integer, m1 As Integer, fm As Integer, ByRef OutTbl(,) As String, idx As Integer)
        ' meisai needs at least 17 columns and OutTbl at least 34. With m1 0, columns 18-34 of row
        ' idx keep what they held. Column 26 is the quantity column of the opening half, and fm is
        ' stored as its decimal string.
        For c As Integer = 1 To 17
            OutTbl(idx, c) = meisai(k, c)
            If m1 > 0 Then OutTbl(idx, 17 + c) = meisai(m1, c)
        Next
        OutTbl(idx, 9) = fm
        If m1 > 0 Then OutTbl(idx, 26) = fm
    End Sub
End Module
