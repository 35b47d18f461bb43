' Serves as a base for client objects that report busy state and initialization through property
' notifications, and raise events when setup finishes and when errors occur. Derived classes call
' RaiseInitializeCompleteEvent once their setup finishes and RaiseExceptionEvent on failure; the
' latter clears IsBusy, notifies handlers, then rethrows. Disposal runs OnDisposing at most once.
' ExceptionEventArgs carries the exception to handlers.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.CompilerServices
Public MustInherit Class ClientBase : Inherits ObjectBase : Implements IDisposable

    Private _booIsBusy As Boolean = False
    Private _strIsBusyText As String = "Bitte warten..."
    Private _booInitializeCompleted As Boolean = False

    Public Event InitializeComplete As EventHandler(Of EventArgs)
    Public Event ExceptionEvent As EventHandler(Of ExceptionEventArgs)

    Public Property IsBusy As Boolean
        Get
            Return _booIsBusy
        End Get
        Set(value As Boolean)
            ' Only a real change notifies, so setting the same value again raises nothing.
            If Not _booIsBusy = value Then
                _booIsBusy = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property IsBusyText As String
        Get
            Return _strIsBusyText
        End Get
        Set(value As String)
            SetProperty(_strIsBusyText, value)
        End Set
    End Property

    Public ReadOnly Property InitializeCompleted As Boolean
        Get
            Return _booInitializeCompleted
        End Get
    End Property

    Protected Sub RaiseInitializeCompleteEvent()
        RaiseEvent InitializeComplete(Me, New EventArgs())
        ' The flag is set after handlers run, so a handler that reads InitializeCompleted still
        ' sees False.
        _booInitializeCompleted = True
        OnPropertyChanged(NameOf(InitializeCompleted))
    End Sub

    Protected Sub RaiseExceptionEvent(ex As Exception)
        IsBusy = False
        RaiseEvent ExceptionEvent(Me, New ExceptionEventArgs(ex))
        ' Throw ex rethrows after the handlers run, so callers still see the failure, but the
        ' stack trace now starts here.
        Throw ex
    End Sub


    Protected Overridable Sub OnDisposing()

    End Sub

    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                OnDisposing()
            End If

        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)

        GC.SuppressFinalize(Me)
    End Sub


End Class
Public Class ExceptionEventArgs : Inherits EventArgs

    Private _objException As Exception = Nothing
    Public Sub New(Exception As Exception)
        _objException = Exception
    End Sub

    Public ReadOnly Property Exception As Exception
        Get
            Return _objException
        End Get
    End Property
End Class
