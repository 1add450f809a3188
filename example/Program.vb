' Plays the part of a COM client (VB6, VBA), which there is no COM to host here. The pointer to the
' client's procedure is made by Marshal.GetFunctionPointerForDelegate from a delegate of the
' wrapper's private DoWork type, reached by reflection: it stands in for the COM client's AddressOf.
Module Program

    Private WithEvents worker As New BackgroundWorkerWrapper()
    Private ReadOnly completed As New ManualResetEvent(False)
    ' Kept in a field while its pointer is in use.
    Private procedure As [Delegate]

    Sub Main(args As String())
        Dim argument As Object = If(args.Length > 0, args(0), "10")
        Dim doWorkType = GetType(BackgroundWorkerWrapper).GetNestedType("DoWork", BindingFlags.NonPublic)
        procedure = [Delegate].CreateDelegate(doWorkType, GetType(Program).GetMethod(NameOf(SumUpTo), BindingFlags.NonPublic Or BindingFlags.Static))
        Dim callback = Marshal.GetFunctionPointerForDelegate(procedure)

        Console.WriteLine("RunWorkerSync " & argument)
        worker.RunWorkerSync(callback, argument)

        Console.WriteLine("RunWorkerAsync " & argument)
        completed.Reset()
        worker.RunWorkerAsync(callback, argument)
        completed.WaitOne()

        Console.WriteLine("RunWorkerAsync " & argument & ", then CancelAsync")
        completed.Reset()
        worker.RunWorkerAsync(callback, argument)
        worker.CancelAsync()
        completed.WaitOne()
    End Sub

    ' The client's own procedure, with DoWork's signature: adds up 1 to the argument.
    Private Sub SumUpTo(ByRef argument As Object, ByRef e As RunWorkerCompletedEventArgsWrapper)
        Dim n As Integer
        If Not Integer.TryParse(CStr(argument), n) Then
            e.Error.Number = 13
            e.Error.Description = "Not a whole number: " & CStr(argument)
            Return
        End If
        Dim sum As Long = 0
        For i = 1 To n
            If worker.CancellationPending Then
                e.Cancelled = True
                Return
            End If
            sum += i
            If i * 100L \ n > (i - 1) * 100L \ n Then
                worker.ReportProgress(CInt(i * 100L \ n))
                Thread.Sleep(10) ' stands for a slice of real work
            End If
        Next
        e.SetResult(sum)
    End Sub

    Private Sub worker_ProgressChanged(sender As Object, e As ProgressChangedEventArgsWrapper) Handles worker.ProgressChanged
        Console.WriteLine("  progress " & e.ProgressPercentage & "%")
    End Sub

    Private Sub worker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgsWrapper) Handles worker.RunWorkerCompleted
        Console.WriteLine("  completed by " & sender.GetType().Name & ": result " & CStr(e.GetResult()) &
                          ", error " & e.Error.Number & " " & e.Error.Description & ", cancelled " & e.Cancelled)
        completed.Set()
    End Sub

End Module
