' Exposes a BackgroundWorker to COM clients that supply their work as a native function pointer.
' RunWorkerAsync stores the pointer. The DoWork handler turns it into a delegate on a pool thread
' and keeps the wrapper it fills in, and the completion handler raises that wrapper to the client.
' RunWorkerSync runs the same callback on the caller's thread instead. Progress and cancellation
' requests pass straight to the inner worker.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' The three GUID constants give COM clients a fixed class, interface and event-interface identity,
''' so changing them breaks existing registrations.
''' </summary>
<ComClass(BackgroundWorkerWrapper.ClassId, BackgroundWorkerWrapper.InterfaceId, BackgroundWorkerWrapper.EventsId)> _
Public Class BackgroundWorkerWrapper

    Public Const ClassId As String = "0822fc5a-6e89-423f-a647-c58713a924e0"
    Public Const InterfaceId As String = "03516140-e531-4c80-9c13-fb4ed5ec8824"
    Public Const EventsId As String = "1ef41a76-46e3-4c96-9e8c-cb5ac259d17a"

    ''' <summary>
    ''' The native callback must match this signature: it receives the work argument and a fresh
    ''' completion wrapper by reference, and it fills in the result, error and cancellation itself.
    ''' </summary>
    Private Delegate Sub DoWork(ByRef argument As Object, ByRef e As RunWorkerCompletedEventArgsWrapper)
    Public Delegate Sub RunWorkerCompletedEventHandler(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgsWrapper)
    Public Delegate Sub ProgressChangedEventHandler(ByVal sender As Object, ByVal e As ProgressChangedEventArgsWrapper)

    Private WithEvents backgroundWorker As BackgroundWorker
    ''' <summary>
    ''' RunWorkerAsync sets this before the run starts, and the DoWork handler reads it on the
    ''' worker thread.
    ''' </summary>
    Private callback As IntPtr
    Private results As RunWorkerCompletedEventArgsWrapper

    Public Sub New()
        backgroundWorker = New BackgroundWorker()
        ' Both flags must be on, or ReportProgress and CancelAsync on the inner worker throw
        ' InvalidOperationException.
        backgroundWorker.WorkerReportsProgress = True
        backgroundWorker.WorkerSupportsCancellation = True
    End Sub

    Private Sub backgroundWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles backgroundWorker.DoWork
        Dim doWorkDelegate As DoWork = CType(Marshal.GetDelegateForFunctionPointer(callback, GetType(DoWork)), DoWork)
        Dim runWorkerCompletedEvt As New RunWorkerCompletedEventArgsWrapper
        ' If the callback throws, results keeps its previous value and the worker reports the
        ' exception through e.Error instead.
        doWorkDelegate(e.Argument, runWorkerCompletedEvt)
        results = runWorkerCompletedEvt
    End Sub

    Private Sub backgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles backgroundWorker.ProgressChanged
         RaiseEvent ProgressChanged(sender, New ProgressChangedEventArgsWrapper(e))
    End Sub

    Private Sub backgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles backgroundWorker.RunWorkerCompleted
         ' The stored results are raised, so Error and Cancelled carry what the callback set; if
         ' the callback threw, e is wrapped instead, so its exception is reported.
         If e.Error IsNot Nothing Then results = New RunWorkerCompletedEventArgsWrapper(e)
         RaiseEvent RunWorkerCompleted(sender, results)
    End Sub

    Public Event ProgressChanged As ProgressChangedEventHandler
    Public Event RunWorkerCompleted As RunWorkerCompletedEventHandler

    Public Sub RunWorkerSync(ByVal callback As IntPtr, ByVal argument As Object)
        Dim doWorkDelegate As DoWork = CType(Marshal.GetDelegateForFunctionPointer(callback, GetType(DoWork)), DoWork)
        Dim runWorkerCompletedEvt As New RunWorkerCompletedEventArgsWrapper
        doWorkDelegate(argument, runWorkerCompletedEvt)
        ' The sender here is this wrapper, while the async path passes the inner BackgroundWorker.
        ' An exception from the callback reaches the caller instead of being wrapped.
        RaiseEvent RunWorkerCompleted(Me, runWorkerCompletedEvt)
    End Sub


    Public Sub RunWorkerAsync(ByVal callback As IntPtr, ByVal argument As Object)
        Me.callback = callback
        backgroundWorker.RunWorkerAsync(argument)
    End Sub

    Public Sub ReportProgress(ByVal percentProgress As Integer)
        ' No user state is passed, so listeners see UserState as Nothing.
        backgroundWorker.ReportProgress(percentProgress)
    End Sub

    Public Sub CancelAsync()
        ' This only sets CancellationPending; the callback has to poll it and set Cancelled on its
        ' wrapper.
        backgroundWorker.CancelAsync()
    End Sub

    Public ReadOnly Property CancellationPending() As Boolean
        Get
            Return backgroundWorker.CancellationPending
        End Get
    End Property

    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return backgroundWorker.IsBusy
        End Get
    End Property
       
End Class

''' <summary>
''' Pairs an error code with a message. A new instance holds Number 0 and no Description, and -1
''' marks an exception copied from the framework.
''' </summary>
<ComClass(ErrorInfo.ClassId, ErrorInfo.InterfaceId, ErrorInfo.EventsId)> _
Public Class ErrorInfo

    Public Const ClassId As String = "4881d9da-a8f7-4571-bb68-4694a14a509c"
    Public Const InterfaceId As String = "5e4250aa-44e5-45a6-9f65-7fdf7132226e"
    Public Const EventsId As String = "37ae809c-e4ad-4ff0-976d-89d400967d8c"

    Private _number As Integer
    Private _description As String


    Public Property Number() As Integer
        Get
            Return _number
        End Get
        Set(ByVal value As Integer)
            _number = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property
End Class
