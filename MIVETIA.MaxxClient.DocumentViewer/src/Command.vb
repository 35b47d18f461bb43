' Wraps a parameterless Action as a WPF ICommand that can always run; the command parameter is
' ignored and this class never raises CanExecuteChanged.
Imports System.Windows.Input

Public Class Command
    Implements System.Windows.Input.ICommand
    Private _action As Action = Nothing

    Public Sub New(action As Action)
        _action = action
    End Sub

    Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' A command built with Nothing does nothing when executed.
        If (_action IsNot Nothing) Then
            _action.Invoke
        End If
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function
End Class
