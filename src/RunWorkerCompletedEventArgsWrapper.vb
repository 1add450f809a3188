' Holds the outcome of one run in COM-visible form: the result object, an ErrorInfo and a
' cancellation flag. The native callback fills in a default instance. When the callback threw, the
' worker wrapper's completion handler builds one from the framework's event arguments instead.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComClass(RunWorkerCompletedEventArgsWrapper.ClassId, RunWorkerCompletedEventArgsWrapper.InterfaceId, RunWorkerCompletedEventArgsWrapper.EventsId)> _
Public Class RunWorkerCompletedEventArgsWrapper

    Public Const ClassId As String = "235ee361-37d9-4223-9ced-17579289f018"
    Public Const InterfaceId As String = "0e2d5030-0cc7-4b45-826a-78ab947e776b"
    Public Const EventsId As String = "c42311cd-726a-4b58-8158-e3603b043b06"

    Private _result As Object
    Private _error As ErrorInfo
    Private _cancelled As Boolean

    Public Sub New()
        _result = Nothing
        ' Error is not Nothing on an instance made here, so the callback can set Number and
        ' Description directly, with Number 0 meaning no error.
        _error = New ErrorInfo()
        _cancelled = False
    End Sub

    Public Sub New(ByVal result As Object, ByVal [error] As ErrorInfo, ByVal cancelled As Boolean)
        _result = result
        _error = [error]
        _cancelled = cancelled
    End Sub

    Public Sub New(ByVal e As RunWorkerCompletedEventArgs)
        ' Reading e.Result throws when an error occurred or the run was cancelled, so it is copied
        ' only on success and stays Nothing otherwise.
        If e.Error Is Nothing AndAlso Not e.Cancelled Then
            _result = e.Result
        End If
        _error = New ErrorInfo()
        If e.Error IsNot Nothing Then
            _error.Number = -1
            _error.Description = e.Error.Message
        End If
        _cancelled = e.Cancelled
    End Sub

    Public Sub SetResult(ByVal result As Object)
        _result = result
    End Sub

    Public Function GetResult() As Object
        Return _result
    End Function


    Public Property [Error]() As ErrorInfo
        Get
            Return _error
        End Get
        Set(ByVal value As ErrorInfo)
            _error = value
        End Set
    End Property

    Public Property Cancelled() As Boolean
        Get
            Return _cancelled
        End Get
        Set(ByVal value As Boolean)
            _cancelled = value
        End Set
    End Property

End Class
