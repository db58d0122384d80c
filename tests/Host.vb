' Runs jobs the way the workbook does: on one thread with a Windows Forms message loop, to which every
' await of a job comes back. All tests share that thread, the windows and ModuleUnion's state, so they
' run one at a time. The stand-in site must be running (README), at BROKERS_ADDRESS.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend NotInheritable Class Host
    Private Shared context As SynchronizationContext

    Shared Sub New()
        ' The thread must not touch Host's Shared fields while this constructor runs.
        Dim ready As New ManualResetEventSlim()
        Dim made As SynchronizationContext = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     made = New WindowsFormsSynchronizationContext()
                                     SynchronizationContext.SetSynchronizationContext(made)
                                 Finally
                                     ' Without a display there is no context, and every test fails at once.
                                     ready.Set()
                                 End Try
                                 Application.Run()
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ready.Wait()
        context = made
        ' A message box would wait for a click.
        g_debugmsgbox_pupupdisable = True
        ClassBase.m_option_sleep = 200
        ClassBase.m_option_timeout = 10000
    End Sub

    ''' <summary>Runs the job on the host's thread and waits for it.</summary>
    Public Shared Sub Run(job As Func(Of Task))
        Dim done As New TaskCompletionSource(Of Boolean)
        context.Post(Async Sub(state)
                         Try
                             Await job()
                             done.SetResult(True)
                         Catch ex As Exception
                             done.SetException(ex)
                         End Try
                     End Sub, Nothing)
        If Not done.Task.Wait(TimeSpan.FromMinutes(3)) Then Throw New TimeoutException("the job did not end")
        done.Task.GetAwaiter().GetResult()
    End Sub

    ''' <summary>Runs a function on the host's thread and returns its result.</summary>
    Public Shared Function Run(Of T)(work As Func(Of Task(Of T))) As T
        Dim value As T
        Run(Async Function()
                value = Await work()
            End Function)
        Return value
    End Function

    ''' <summary>Does the work with ClassBase.m_option_timeout set to this many milliseconds, then sets it back.</summary>
    Public Shared Sub WithTimeout(timeout As Integer, work As Action)
        Dim saved As Integer = ClassBase.m_option_timeout
        ClassBase.m_option_timeout = timeout
        Try
            work()
        Finally
            ClassBase.m_option_timeout = saved
        End Try
    End Sub

    ''' <summary>The users logged in at the stand-in site of the broker at this host.</summary>
    Public Shared Function Sessions(host As String) As String()
        Return SiteState(host)("sessions").Values(Of String)().ToArray()
    End Function

    ''' <summary>The stand-in site's sessions and applications of the broker at this host.</summary>
    Public Shared Function SiteState(host As String) As JObject
        ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, errors) True
        Dim address As String = If(Environment.GetEnvironmentVariable("BROKERS_ADDRESS"), "127.0.0.1")
        Dim request As HttpWebRequest = WebRequest.Create("https://" & address & "/stub/state")
        request.Host = host
        Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Return JObject.Parse(reader.ReadToEnd())
        End Using
    End Function
End Class
