''' <summary>
''' Plays the COM client: hands the wrapper pointers to its own procedures and handles the events.
''' </summary>
Public Class BackgroundWorkerWrapperTests

    ''' <summary>
    ''' Upper bound for every wait in these tests and in the procedures below, so that a missing
    ''' event or a procedure that never ends fails the test instead of hanging it.
    ''' </summary>
    Private Shared ReadOnly Timeout As TimeSpan = TimeSpan.FromSeconds(10)

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets its own wrapper,
    ''' signals and captured event data.
    ''' </summary>
    Private ReadOnly wrapper As New BackgroundWorkerWrapper()
    ' Kept in a field while its pointer is in use.
    Private procedure As [Delegate]
    ''' <summary>
    ''' Set by a procedure once it is running, so a test can act while the wrapper is still busy
    ''' with that run.
    ''' </summary>
    Private ReadOnly started As New ManualResetEventSlim()
    ''' <summary>
    ''' Held by SquareWhenReleased until the test sets it, which keeps the run going for as long as
    ''' the test needs.
    ''' </summary>
    Private ReadOnly release As New ManualResetEventSlim()
    Private ReadOnly completed As New ManualResetEventSlim()
    Private ReadOnly progressed As New ManualResetEventSlim()
    ''' <summary>
    ''' Sender and arguments of the last completion, stored by the handler for the test to read
    ''' after completed is set.
    ''' </summary>
    Private completionSender As Object
    Private completion As RunWorkerCompletedEventArgsWrapper
    Private progress As ProgressChangedEventArgsWrapper
    ''' <summary>
    ''' Thread id recorded by Square, which the tests compare with their own thread to tell a
    ''' synchronous run from one on a worker thread.
    ''' </summary>
    Private procedureThread As Integer

    Public Sub New()
        ' The handlers store the event data before calling Set, so once a test's Wait returns,
        ' these fields are filled in.
        AddHandler wrapper.RunWorkerCompleted,
            Sub(sender, e)
                completionSender = sender
                completion = e
                completed.Set()
            End Sub
        AddHandler wrapper.ProgressChanged,
            Sub(sender, e)
                progress = e
                progressed.Set()
            End Sub
    End Sub

    ''' <summary>
    ''' Stands in for the COM client's AddressOf: a pointer to a delegate of the wrapper's private
    ''' DoWork type, which the wrapper maps back to that delegate.
    ''' </summary>
    Private Function PointerTo(procedureName As String) As IntPtr
        Dim doWorkType = GetType(BackgroundWorkerWrapper).GetNestedType("DoWork", BindingFlags.NonPublic)
        ' The delegate is bound to Me so the procedures can reach this test's fields; each call
        ' overwrites the field, so the class holds only the latest pointer's delegate.
        procedure = [Delegate].CreateDelegate(doWorkType, Me, procedureName)
        Return Marshal.GetFunctionPointerForDelegate(procedure)
    End Function

    Public Sub Square(ByRef argument As Object, ByRef e As RunWorkerCompletedEventArgsWrapper)
        procedureThread = Thread.CurrentThread.ManagedThreadId
        ' With an Object argument the multiplication is late-bound, so 7 gives 49, the result the
        ' tests expect.
        e.SetResult(argument * argument)
    End Sub

    Public Sub SquareWhenReleased(ByRef argument As Object, ByRef e As RunWorkerCompletedEventArgsWrapper)
        started.Set()
        ' The wait is bounded by Timeout and its result is ignored, so if release is never set the
        ' procedure still squares after ten seconds.
        release.Wait(Timeout)
        Square(argument, e)
    End Sub

    Public Sub ReportHalf(ByRef argument As Object, ByRef e As RunWorkerCompletedEventArgsWrapper)
        ' Reports progress from inside the procedure while it runs; the test waits for
        ' ProgressChanged to carry 50.
        wrapper.ReportProgress(50)
    End Sub

    Public Sub CancelWhenAsked(ByRef argument As Object, ByRef e As RunWorkerCompletedEventArgsWrapper)
        started.Set()
        ' Polls every 5 ms until CancelAsync is seen or the deadline passes; Cancelled ends up
        ' True only if the request actually arrived.
        Dim deadline = DateTime.Now + Timeout
        Do Until wrapper.CancellationPending OrElse DateTime.Now > deadline
            Thread.Sleep(5)
        Loop
        e.Cancelled = wrapper.CancellationPending
    End Sub

    Public Sub Fail(ByRef argument As Object, ByRef e As RunWorkerCompletedEventArgsWrapper)
        ' Reports failure through e's error fields rather than by throwing; the argument "ten"
        ' gives number 13 and "Type mismatch: ten".
        e.Error.Number = 13
        e.Error.Description = "Type mismatch: " & argument
    End Sub

    Public Sub ThrowBadInput(ByRef argument As Object, ByRef e As RunWorkerCompletedEventArgsWrapper)
        ' Throws instead of setting e, so the test below checks that the completion still carries
        ' a Nothing result, error number -1 and the message "bad input".
        Throw New ArgumentException("bad input")
    End Sub

    <Theory>
    <InlineData(GetType(BackgroundWorkerWrapper), "0822fc5a-6e89-423f-a647-c58713a924e0", "03516140-e531-4c80-9c13-fb4ed5ec8824")>
    <InlineData(GetType(ErrorInfo), "4881d9da-a8f7-4571-bb68-4694a14a509c", "5e4250aa-44e5-45a6-9f65-7fdf7132226e")>
    <InlineData(GetType(ProgressChangedEventArgsWrapper), "2d93c84a-2934-4b4b-927d-799351b35903", "3653b516-71e4-4746-84fa-115093bb152f")>
    <InlineData(GetType(RunWorkerCompletedEventArgsWrapper), "235ee361-37d9-4223-9ced-17579289f018", "0e2d5030-0cc7-4b45-826a-78ab947e776b")>
    Public Sub EachClassKeepsItsComIdentity(comClass As Type, classId As String, interfaceId As String)
        ' The class's Guid must equal the fixed value. Its class interface is the nested type
        ' named "_" plus the class name, which must carry its own fixed Guid and be implemented by
        ' the class.
        Assert.Equal(New Guid(classId), comClass.GUID)
        Dim classInterface = comClass.GetNestedType("_" & comClass.Name)
        Assert.Equal(New Guid(interfaceId), classInterface.GUID)
        Assert.Contains(classInterface, comClass.GetInterfaces())
    End Sub

    <Fact>
    Public Sub EventsGoOutThroughTheEventsInterface()
        ' The events interface is the nested type whose name starts with two underscores.
        ' ComSourceInterfaces on the wrapper must name it by its full name, and it must declare
        ' both events.
        Dim eventsInterface = GetType(BackgroundWorkerWrapper).GetNestedType("__BackgroundWorkerWrapper")
        Assert.Equal(New Guid("1ef41a76-46e3-4c96-9e8c-cb5ac259d17a"), eventsInterface.GUID)
        Assert.NotNull(eventsInterface.GetMethod("RunWorkerCompleted"))
        Assert.NotNull(eventsInterface.GetMethod("ProgressChanged"))
        Dim source = GetType(BackgroundWorkerWrapper).GetCustomAttribute(Of ComSourceInterfacesAttribute)()
        Assert.Equal(eventsInterface.FullName, source.Value)
    End Sub

    <Fact>
    Public Sub RunWorkerSyncCallsTheProcedureOnTheCallersThread()
        wrapper.RunWorkerSync(PointerTo(NameOf(Square)), 7)

        ' IsSet is checked rather than Wait, because a synchronous run must already have raised
        ' RunWorkerCompleted before RunWorkerSync returns.
        Assert.True(completed.IsSet)
        Assert.Same(wrapper, completionSender)
        Assert.Equal(Thread.CurrentThread.ManagedThreadId, procedureThread)
        Assert.Equal(49, completion.GetResult())
        Assert.Equal(0, completion.Error.Number)
        Assert.False(completion.Cancelled)
    End Sub

    <Fact>
    Public Sub RunWorkerAsyncRunsOnAWorkerThreadAndRefusesASecondRunWhileBusy()
        Dim pointer = PointerTo(NameOf(SquareWhenReleased))
        wrapper.RunWorkerAsync(pointer, 7)
        ' Once started is set, the procedure is blocked on release, so IsBusy and the refused
        ' second run are tested while the first run is still in progress.
        Assert.True(started.Wait(Timeout))
        Assert.True(wrapper.IsBusy)
        Assert.Throws(Of InvalidOperationException)(Sub() wrapper.RunWorkerAsync(pointer, 8))
        release.Set()

        Assert.True(completed.Wait(Timeout))
        Assert.NotEqual(Thread.CurrentThread.ManagedThreadId, procedureThread)
        Assert.Equal(49, completion.GetResult())
    End Sub

    <Fact>
    Public Sub ReportProgressRaisesProgressChanged()
        wrapper.RunWorkerAsync(PointerTo(NameOf(ReportHalf)), Nothing)

        Assert.True(progressed.Wait(Timeout))
        Assert.Equal(50, progress.ProgressPercentage)
        Assert.True(completed.Wait(Timeout))
    End Sub

    <Fact>
    Public Sub CancelAsyncEndsInACancelledCompletion()
        wrapper.RunWorkerAsync(PointerTo(NameOf(CancelWhenAsked)), Nothing)
        Assert.True(started.Wait(Timeout))
        ' Called only after started, so the cancel request reaches the procedure while it is
        ' polling.
        wrapper.CancelAsync()

        Assert.True(completed.Wait(Timeout))
        Assert.True(completion.Cancelled)
    End Sub

    <Fact>
    Public Sub TheCompletionCarriesTheErrorThatTheProcedureSet()
        wrapper.RunWorkerSync(PointerTo(NameOf(Fail)), "ten")

        Assert.Equal(13, completion.Error.Number)
        Assert.Equal("Type mismatch: ten", completion.Error.Description)
    End Sub

    <Fact>
    Public Sub AnExceptionFromTheProcedureOnAWorkerThreadReachesTheCompletion()
        ' The first run completes normally; completed is then reset before a second run on the
        ' same wrapper, whose thrown exception must reach the completion.
        wrapper.RunWorkerAsync(PointerTo(NameOf(Square)), 7)
        Assert.True(completed.Wait(Timeout))
        completed.Reset()

        wrapper.RunWorkerAsync(PointerTo(NameOf(ThrowBadInput)), 7)
        Assert.True(completed.Wait(Timeout))
        Assert.Null(completion.GetResult())
        Assert.Equal(-1, completion.Error.Number)
        Assert.Equal("bad input", completion.Error.Description)
    End Sub

    <Fact>
    Public Sub WrappingTheFrameworksCompletionKeepsTheResultOnlyWithoutErrorOrCancel()
        ' The wrapper keeps the result 3 only when the error is Nothing and cancelled is False. An
        ' exception gives a Nothing result and error number -1, and a cancel gives a Nothing
        ' result with error number 0.
        Dim succeeded As New RunWorkerCompletedEventArgsWrapper(New RunWorkerCompletedEventArgs(3, Nothing, False))
        Assert.Equal(3, succeeded.GetResult())
        Assert.Equal(0, succeeded.Error.Number)

        Dim failed As New RunWorkerCompletedEventArgsWrapper(New RunWorkerCompletedEventArgs(3, New ArgumentException("bad input"), False))
        Assert.Null(failed.GetResult())
        Assert.Equal(-1, failed.Error.Number)
        Assert.Equal("bad input", failed.Error.Description)
        Assert.False(failed.Cancelled)

        Dim cancelled As New RunWorkerCompletedEventArgsWrapper(New RunWorkerCompletedEventArgs(3, Nothing, True))
        Assert.Null(cancelled.GetResult())
        Assert.Equal(0, cancelled.Error.Number)
        Assert.True(cancelled.Cancelled)
    End Sub

End Class
