' Parses a printed text block into PrintoutItems. FromBytes drops one byte, reads the rest as a
' TLV container, and walks its objects depth-first through ReadDataObject. Attribute objects can
' start a new item, and text-line objects add text to the current one. Items left without any text
' are removed at the end.
Imports System.Collections.Generic

Public Class PrintTextBlockAPDU
    Inherits APDU
    Private _objPrintoutItems As List(Of PrintoutItem)
    Public ReadOnly Property PrintoutItems() As List(Of PrintoutItem)
        Get
            Return _objPrintoutItems
        End Get
    End Property

    Public Sub New()
        MyBase.New(APDUType.PrintTextBlock, 6, 211)
        _objPrintoutItems = New List(Of PrintoutItem)
        ' This first item collects any text that comes before an attribute object; if no text
        ' reaches it, the final filter removes it.
        _objPrintoutItems.Add(New PrintoutItem)
    End Sub

    Public Overrides Sub FromBytes(Data As List(Of Byte))
        MyBase.FromBytes(Data)

        Data.RemoveAt(0)
        Dim objTLVContainer As TLVContainer = TLVContainer.GetTLVContainer(Data)

        If objTLVContainer IsNot Nothing Then

            For Each objDataObject In objTLVContainer.DataObjects
                ReadDataObject(objDataObject)
            Next
        End If

        ' Keeps only items with at least one text line, so an attribute followed by no text leaves
        ' no empty item behind.
        Dim return_value As New List(Of PrintoutItem)
        For i = 0 To _objPrintoutItems.Count - 1
            Dim objPrintoutItem = _objPrintoutItems(i)
            If objPrintoutItem.PrintoutData.Count > 0 Then
                return_value.Add(objPrintoutItem)
            End If
        Next
        _objPrintoutItems = return_value
    End Sub

    Private Sub ReadDataObject(objDataObject As DataObject)

        If objDataObject.DatObjectID = DataObjectID.Constructed Then

            ' Constructed data object

            Dim objConstructedDataObject = DirectCast(objDataObject, ConstructedDataObject)

            For Each objSubDataObject In objConstructedDataObject.SubDataObjects
                ReadDataObject(objSubDataObject)
            Next

        ElseIf objDataObject.DataObjectType = DataObjectType.Primitive Then

            If objDataObject.TagNumber = 9 Then

                ' Attribute data object (format control information)

                Dim objAttributeDataObject = DirectCast(objDataObject, AttributeDataObject)

                If objAttributeDataObject IsNot Nothing Then
                    ' Bit &H80 of the attribute starts a new item, so text, an attribute with
                    ' &H80, and more text give two items with one line each.
                    If (objAttributeDataObject.Attribute And 128) <> 0 Then
                        Me._objPrintoutItems.Add(New PrintoutItem)
                    End If
                End If

            ElseIf objDataObject.TagNumber = 7 Then

                Dim objTextLinesDataObject = DirectCast(objDataObject, TextLinesDataObject)

                If objTextLinesDataObject IsNot Nothing Then
                    ' Text always goes to the last item in the list.
                    Me._objPrintoutItems(Me._objPrintoutItems.Count - 1).PrintoutData.Add(objTextLinesDataObject.ASCIIText)
                End If

            End If

        End If
    End Sub

End Class
