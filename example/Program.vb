' The host's part, as the Excel workbook does it: one broker object, its fields set, one job called by
' name, Application.DoEvents until the job's finish flag is 1, then the fields the host reads.
'
'   ralvoBex.Example.exe <class> <job> [job arguments] [+ <job> [job arguments] ...]
'
' Jobs joined by "+" run one after another on the same object, as the workbook's buttons do. A job
' argument that reads as a number is passed as a Double, any other as a String, as the workbook's
' cells give them.
' Credentials and options come from the environment: m_userid, m_pass, m_meigi, m_pin, m_isAccount,
' m_option_Testmode, m_option_sleep, m_option_timeout (milliseconds).
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: ralvoBex.Example.exe <class> <job> [job arguments] [+ <job> [job arguments] ...]")
            Return 2
        End If
        ' The jobs' awaits come back to this thread, as they do in the workbook.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' Nobody is there to answer a message box.
        ralvoBex.ModuleUnion.g_debugmsgbox_pupupdisable = True

        Dim broker As ralvoBex.ClassBase = Activator.CreateInstance(GetType(ralvoBex.ClassBase).Assembly.GetType("ralvoBex." & args(0), True))
        broker.m_userid = Environ("m_userid")
        broker.m_pass = Environ("m_pass")
        broker.m_meigi = Environ("m_meigi")
        broker.m_pin = Environ("m_pin")
        broker.m_isAccount = Environ("m_isAccount") = "1" Or LCase(Environ("m_isAccount")) = "true"
        broker.m_option_Testmode = Environ("m_option_Testmode") = "1" Or LCase(Environ("m_option_Testmode")) = "true"
        If Environ("m_option_sleep") <> "" Then ralvoBex.ClassBase.m_option_sleep = CInt(Environ("m_option_sleep"))
        If Environ("m_option_timeout") <> "" Then ralvoBex.ClassBase.m_option_timeout = CInt(Environ("m_option_timeout"))

        Dim rest As New List(Of String)(args.Skip(1))
        Do While rest.Count > 0
            Dim n As Integer = rest.IndexOf("+")
            If n < 0 Then n = rest.Count
            Dim job As String = rest(0)
            Dim jobArgs As Object() = rest.GetRange(1, n - 1).Select(Function(a) If(IsNumeric(a), CObj(CDbl(a)), a)).ToArray()
            rest.RemoveRange(0, Math.Min(n + 1, rest.Count))

            broker.FinishSW = 0
            broker.FinishSWL = 0
            Dim running As Task = CallByName(broker, job, CallType.Method, jobArgs)
            ' LoginT and logoutT end with FinishSWL, the other jobs with FinishSW. A job that sets
            ' neither (Check_ErrorDisplay) is over when its task is.
            Do Until If(job = "LoginT" Or job = "logoutT", broker.FinishSWL, broker.FinishSW) = 1 Or running.IsCompleted
                Application.DoEvents()
                Thread.Sleep(10)
            Loop
            Console.WriteLine("== " & args(0) & "." & job & " " & String.Join(" ", jobArgs))
            Console.WriteLine("result:   " & broker.result)
            Console.WriteLine("ReturnCd: " & broker.ReturnCd)
            Console.WriteLine("mess:     " & broker.mess)
            Console.WriteLine("errmess:  " & broker.errmess)
            Console.WriteLine("Plist:    " & broker.Plist)
        Loop
        Return 0
    End Function

End Module
