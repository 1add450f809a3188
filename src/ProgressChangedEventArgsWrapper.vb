' Carries a progress report to COM clients as a plain object with a settable percentage and user
' state, copied either from the framework's ProgressChangedEventArgs or from explicit values.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComClass(ProgressChangedEventArgsWrapper.ClassId, ProgressChangedEventArgsWrapper.InterfaceId, ProgressChangedEventArgsWrapper.EventsId)> _
Public Class ProgressChangedEventArgsWrapper

    Public Const ClassId As String = "2d93c84a-2934-4b4b-927d-799351b35903"
    Public Const InterfaceId As String = "3653b516-71e4-4746-84fa-115093bb152f"
    Public Const EventsId As String = "bf35b384-0123-4c93-af50-36bd0511a826"

    Private _progressPercentage As Integer
    Private _userState As Object

    ''' <summary>
    ''' COM creation needs a parameterless constructor; the values start as 0 and Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal progressPercentage As Integer, ByVal userState As Object)
        _progressPercentage = progressPercentage
        _userState = userState
    End Sub

    ''' <summary>
    ''' Both values are copied once, so the wrapper stays readable after the event without holding
    ''' the framework arguments.
    ''' </summary>
    Public Sub New(ByVal e As ProgressChangedEventArgs)
        _progressPercentage = e.ProgressPercentage
        _userState = e.UserState
    End Sub

    Public Property ProgressPercentage() As Integer
        Get
            Return _progressPercentage
        End Get
        Set(ByVal value As Integer)
            _progressPercentage = value
        End Set
    End Property

    Public Property UserState() As Object
        Get
            Return _userState
        End Get
        Set(ByVal value As Object)
            _userState = value
        End Set
    End Property

End Class
