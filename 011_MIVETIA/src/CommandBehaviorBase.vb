' Links a command to a WPF control that is held only through a weak reference, so the behavior
' does not keep the control alive. Setting Command moves the CanExecuteChanged subscription to the
' new command and refreshes state; derived classes override UpdateEnabledState and call
' ExecuteCommand.
Imports System.Windows.Input

Public MustInherit Class CommandBehaviorBase(Of T As System.Windows.Controls.Control)

    Private _command As ICommand
    Private _commandParameter As Object
    Private ReadOnly _targetObject As WeakReference

    Protected Sub New(targetObject As T)
        _targetObject = New WeakReference(targetObject)
    End Sub

    Public Property Command As ICommand
        Get
            Return _command
        End Get
        Set(value As ICommand)
            ' Unhooks the old command first, so a replaced command no longer calls back into this
            ' behavior.
            If _command IsNot Nothing Then
                RemoveHandler _command.CanExecuteChanged, AddressOf CommandCanExecuteChanged
            End If
            _command = value
            If _command IsNot Nothing Then
                AddHandler _command.CanExecuteChanged, AddressOf CommandCanExecuteChanged
                UpdateEnabledState()
            End If
        End Set
    End Property

    Public Property CommandParameter As Object
        Get
            Return _commandParameter
        End Get
        Set(value As Object)
            _commandParameter = value
        End Set
    End Property

    Protected ReadOnly Property TargetObject As T
        Get
            Return TryCast(_targetObject.Target, T)
        End Get
    End Property

    Protected Overridable Sub UpdateEnabledState()
        ' Once the control has been collected, clearing Command also removes the event handler.
        If TargetObject Is Nothing Then
            Me.Command = Nothing
            CommandParameter = Nothing
        End If
    End Sub

    Private Sub CommandCanExecuteChanged(sender As Object, e As EventArgs)
        UpdateEnabledState()
    End Sub

    Protected Overridable Sub ExecuteCommand()
        If Me.Command IsNot Nothing Then
            Me.Command.Execute(CommandParameter)
        End If
    End Sub

End Class
