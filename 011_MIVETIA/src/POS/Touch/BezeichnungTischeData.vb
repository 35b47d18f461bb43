' Immutable pair of a table label and its numeric ID, both set once in the constructor and exposed
' read-only. TischBereich turns each entry into one named table and passes ID on as that table's
' TischBezeichnungID.
Namespace POS.Touch
Public Class BezeichnungTischeData
    Inherits ObjectBase
    Implements IBezeichnungTischeData

#Region "Fields"

    Private _strBezeichnung As String = String.Empty
    Private _lngID As Long = 0

#End Region 'Fields

#Region "Constructors"

    Public Sub New(Bezeichnung As String, ID As Long)
        Me._strBezeichnung = Bezeichnung
        Me._lngID = ID
    End Sub

#End Region 'Constructors

#Region "Properties"

    Public ReadOnly Property Bezeichnung As String Implements IBezeichnungTischeData.Bezeichnung
        Get
            Return _strBezeichnung
        End Get
    End Property

    Public ReadOnly Property ID As Long Implements IBezeichnungTischeData.ID
        Get
            Return _lngID
        End Get
    End Property

#End Region 'Properties

End Class
End Namespace
