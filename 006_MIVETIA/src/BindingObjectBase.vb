' Abstract, data-contract base class that raises PropertyChanged for bindings: derived setters
' call SetProperty, which stores a value that differs from the current one and then notifies
' listeners through OnPropertyChanged.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization

<DataContract()>
Public MustInherit Class BindingObjectBase
    Implements IBindingObjectBase


    Public Event PropertyChanged As PropertyChangedEventHandler Implements IBindingObjectBase.PropertyChanged


    Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional PropertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub


    ''' <summary>
    ''' Uses the type's default equality comparer, so an equal value changes nothing and raises no
    ''' event; returns True only after the field was assigned and PropertyChanged raised.
    ''' </summary>
    Protected Overridable Function SetProperty(Of T)(ByRef Item As T, ByVal Value As T, <CallerMemberName> Optional PropertyName As String = Nothing) As Boolean
        If EqualityComparer(Of T).Default.Equals(Item, Value) Then
            Return False
        Else
            Item = Value
            OnPropertyChanged(PropertyName)
            Return True
        End If
    End Function

End Class
