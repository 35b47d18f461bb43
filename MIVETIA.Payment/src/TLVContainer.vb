''' <summary>
''' Tag Length Value Container defined in ZVT Protokoll Doc page 35-47, chapter 4
''' </summary>
Public Class TLVContainer

#Region "Properties" '###########################################################

    Public ReadOnly Property Length As Integer
        Get
            Return _intLength
        End Get
    End Property
    Private _intLength As Integer

    ''' <summary>
    ''' Parsed data objects in payload order; constructed objects keep their children inside them
    ''' rather than in this list.
    ''' </summary>
    Public ReadOnly Property DataObjects As List(Of DataObject)
        Get
            Return _objDataObjects
        End Get
    End Property
    Private _objDataObjects As List(Of DataObject)

#End Region

#Region "Constructor" '##########################################################

    Public Sub New()
        _objDataObjects = New List(Of DataObject)()
    End Sub

#End Region

    ''' <summary>
    ''' Searches recursively the given ID
    ''' </summary>
    ''' <param name="ID">The ID to be searched</param>
    Public Function SearchRecursive(ID As DataObjectID) As IEnumerable(Of DataObject)
        ' Runs the same depth-first search as ConstructedDataObject, starting from the top-level
        ' list. Matches are returned in order, and constructed objects are only descended into.
        Dim objList As New List(Of DataObject)
        For Each Item In Me.DataObjects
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

    Public Shared Function GetTLVContainer(Data As List(Of Byte)) As TLVContainer

        Dim objMessage As String = ""

        For i As Integer = 0 To Data.Count - 1
            objMessage += Data(i) & " "
        Next

        Dim objTLV As New TLVContainer()
        ' The returned length is not kept; the call only matters for its effect on Data before the
        ' objects are read.
        DataObject.GetLength(Data)
        ' The loop ends only once Data is empty, so each GetDataObject call must remove the bytes
        ' it reads; parsing consumes the caller's list.
        While Data.Count > 0
            Dim objDat As DataObject = DataObject.GetDataObject(Data)
            objTLV._objDataObjects.Add(objDat)
        End While

        Return objTLV

    End Function


End Class
