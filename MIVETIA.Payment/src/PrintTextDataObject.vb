''' <summary>
''' Marks a data object as print text; it adds no parsing beyond its base class.
''' </summary>
Public Class PrintTextDataObject

    Inherits DataObject

#Region "Constructor" '##########################################################

    Public Sub New(ConstrInfo As DataObjectConstructionInfo)
        MyBase.New(DataObjectID.PrintText, ConstrInfo)
    End Sub

#End Region

End Class
