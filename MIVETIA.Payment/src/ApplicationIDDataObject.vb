''' <summary>
''' Holds an application ID read from a data object's bytes; the ID stays Nothing until FromBytes
''' runs after construction.
''' </summary>
Public Class ApplicationIDDataObject

    Inherits DataObject

#Region "Properties" '###########################################################

    Public ReadOnly Property ApplicationID As String
        Get
            Return _strApplicationID
        End Get
    End Property
    Private _strApplicationID As String

#End Region

#Region "Constructor" '##########################################################

    Public Sub New(ConstrInfo As DataObjectConstructionInfo)
        MyBase.New(DataObjectID.ApplicationIDDataObject, ConstrInfo)
    End Sub

#End Region

    Public Overrides Sub FromBytes(Data As System.Collections.Generic.List(Of Byte))
        MyBase.FromBytes(Data)
        ' Reset before the loop so a repeated call does not append to an earlier ID. Each byte is
        ' then added as its decimal text, with no padding or separator, so bytes {10, 5} give
        ' "105".
        _strApplicationID = ""
        For Each DataByte As Byte In Data
            _strApplicationID = _strApplicationID + DataByte.ToString
        Next
    End Sub

End Class
