' Binds an ICommand and its parameter to a control that is held only through a weak reference.
' Subclasses call ExecuteCommand to run the command. Each command assignment and each
' CanExecuteChanged event leads to UpdateEnabledState, which drops the command once the control is
' gone.
Imports System.Windows.Input
Imports System.Windows.Controls

Public MustInherit Class CommandBehaviorBase(Of T As Control)


    Protected Sub New(ByVal targetObject As T)
        ' The weak reference lets the control be collected while this behavior exists; after
        ' collection, TargetObject returns Nothing.
        _targetObject = New WeakReference(targetObject)
    End Sub

    Public Property Command() As ICommand
        Get
            Return _command
        End Get
        Set(ByVal value As ICommand)
            ' Detaching from the previous command first means that command no longer calls back
            ' into this behavior.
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
    Private _command As ICommand

    Public Property CommandParameter() As Object
        Get
            Return _commandParameter
        End Get
        Set(ByVal value As Object)
            _commandParameter = value
        End Set
    End Property
    Private _commandParameter As Object

    Protected ReadOnly Property TargetObject() As T
        Get
            Return TryCast(_targetObject.Target, T)
        End Get
    End Property
    Private ReadOnly _targetObject As WeakReference

    Protected Overridable Sub UpdateEnabledState()
        If TargetObject Is Nothing Then
            ' Assigning Nothing through the setter also removes the CanExecuteChanged handler, and
            ' because the new value is Nothing, UpdateEnabledState is not entered again.
            Command = Nothing
            CommandParameter = Nothing
        ElseIf Command IsNot Nothing Then
        End If
    End Sub

    Private Sub CommandCanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateEnabledState()
    End Sub

    Protected Overridable Sub ExecuteCommand()
        If Command IsNot Nothing Then
            Command.Execute(CommandParameter)
        End If
    End Sub
End Class
