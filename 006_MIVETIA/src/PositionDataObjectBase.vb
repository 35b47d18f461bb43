' Adds a serialized position number that other code can read but only the assembly or subclasses
' can set, calling OnPropertyChanged on each assignment.
Imports System.Runtime.Serialization

<DataContractAttribute()>
Public Class PositionDataObjectBase
    Inherits DataObjectBase
    Implements IPositionDataObjectBase


    <DataMember(Name:="pn")>
    Friend _IntPositionNumber As Integer

    Public ReadOnly Property PositionNumber As Integer Implements IPositionDataObjectBase.PositionNumber
        Get
            Return _IntPositionNumber
        End Get
    End Property

    ''' <summary>
    ''' OnPropertyChanged is called even when the new number equals the old one.
    ''' </summary>
    Protected Friend Sub PositionNumberZuweisen(ByVal Nummer As Integer)
        _IntPositionNumber = Nummer
        OnPropertyChanged("PositionNumber")
    End Sub


End Class
