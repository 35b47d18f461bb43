''' <summary>
''' Parses the name-of-application data object. FromBytes passes the bytes to the base class, then
''' decodes every byte as ASCII into Text. Text is Nothing before parsing and an empty string for
''' empty data.
''' </summary>
Public Class NameOfApplicationDataObject

    Inherits DataObject

    Public ReadOnly Property Text As String
        Get
            Return _strText
        End Get
    End Property
    Private _strText As String

    Public Sub New(ConstrInfo As DataObjectConstructionInfo)
        MyBase.New(DataObjectID.NameOfApplication, ConstrInfo)
    End Sub

    Public Overrides Sub FromBytes(Data As System.Collections.Generic.List(Of Byte))
        MyBase.FromBytes(Data)
        ' ASCII decoding turns bytes above 127 into '?'.
        _strText = System.Text.Encoding.ASCII.GetString(Data.GetRange(0, Data.Count).ToArray())
    End Sub

End Class
