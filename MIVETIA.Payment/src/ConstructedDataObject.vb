''' <summary>
''' Holds a constructed data object whose payload is a list of nested data objects, and finds nested
''' objects by ID through SearchRecursive.
''' </summary>
Public Class ConstructedDataObject

    Inherits DataObject

    Private _objSubDataObjects As List(Of DataObject)
    Public ReadOnly Property SubDataObjects As List(Of DataObject)
        Get
            Return _objSubDataObjects
        End Get
    End Property

    Sub New(ConstrInfo As DataObjectConstructionInfo)
        MyBase.New(DataObjectID.Constructed, ConstrInfo)
        _objSubDataObjects = New List(Of DataObject)()
    End Sub

    ''' <summary>
    ''' Searches recursively the given ID
    ''' </summary>
    ''' <param name="ID">The ID to be searched</param>
    Public Function SearchRecursive(ID As DataObjectID) As IEnumerable(Of DataObject)
        ' Searches depth-first in list order. Constructed children are searched but never added
        ' themselves, so children [A with the ID, constructed {B with the ID}] give [A, B], and
        ' asking for the Constructed ID returns nothing.
        Dim objList As New List(Of DataObject)
        For Each Item In Me.SubDataObjects
            If Item.DatObjectID = DataObjectID.Constructed Then
                Dim objConstructed As ConstructedDataObject = Item
                objList.AddRange(objConstructed.SearchRecursive(ID))
            Else
                If Item.DatObjectID = ID Then
                    objList.Add(Item)
                End If
            End If
        Next
        Return objList
    End Function

End Class
