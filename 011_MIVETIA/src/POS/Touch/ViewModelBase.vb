' Base view model for dialogs. Close records whether the close was a cancel, then raises Closing,
' where handlers may cancel it. If nobody cancels, it raises WindowClosed and then Closed.
' DialogWindow listens to WindowClosed and uses AbbrechenButton to decide the dialog's result.
Imports System
Imports System.ComponentModel
Imports System.Windows.Input

Namespace POS.Touch
    Public Class ViewModelBase
        Inherits ObjectBase

        Public Event Closing As EventHandler(Of CancelEventArgs)
        Public Event Closed As EventHandler(Of EventArgs)
        ''' <summary>
        ''' This is the event DialogWindow subscribes to for closing its window and completing its
        ''' task.
        ''' </summary>
        Public Event WindowClosed As EventHandler(Of EventArgs)

#Region "Properties"

        Private _Titel As String
        Public Property Titel As String
            Get
                Return _Titel
            End Get
            Set(value As String)
                _Titel = value
            End Set
        End Property

        Private _CloseCommand As Command
        Public Property CloseCommand As Command
            Get
                Return _CloseCommand
            End Get
            Set(ByVal value As Command)
                _CloseCommand = value
            End Set
        End Property

        ''' <summary>
        ''' True marks a cancelled dialog, so DialogWindow completes its task with False.
        ''' </summary>
        Private _booAbbrechenButton As Boolean = False
        Public Property AbbrechenButton() As Boolean
            Get
                Return _booAbbrechenButton
            End Get
            Set(ByVal value As Boolean)
                _booAbbrechenButton = value
            End Set
        End Property
#End Region

        Public Sub New()
            ' The default close command counts as a cancel, so a dialog closed this way reports
            ' False.
            Me.CloseCommand = New Command(
                Sub()
                    Me.Close(True)
                End Sub)
        End Sub

        Public Sub Close(AbbrechenButton As Boolean)
            ' The flag is stored before Closing is raised, so it keeps the new value even when a
            ' handler cancels.
            _booAbbrechenButton = AbbrechenButton
            Dim _objEventArgs As New CancelEventArgs()
            RaiseEvent Closing(Me, _objEventArgs)
            If _objEventArgs.Cancel Then
                Return
            End If
            ' WindowClosed runs first, so by the time Closed handlers run the dialog's task
            ' already has its result.
            RaiseEvent WindowClosed(Me, New EventArgs())
            RaiseEvent Closed(Me, New EventArgs())
        End Sub

    End Class
End Namespace
