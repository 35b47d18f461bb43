''' <summary>
''' Chooses the concrete data object class for one parsed tag. Constructed tags become
''' ConstructedDataObject, and DataObject.GetDataObject fills in their children. Primitive tags are
''' matched on the whole first tag byte, plus the follow-on number when that byte is 0x1F, and are
''' then given their content through FromBytes. Tags that match nothing become
''' NotSupportedDataObject.
''' </summary>
Public Class DataObjectFactory

    Public Shared Function GetDataObject(ByVal ConstrInfo As DataObjectConstructionInfo) As DataObject
        Dim objResult As DataObject = Nothing

        If ConstrInfo.DataObjectType = DataObjectType.Constructed Then
            objResult = New ConstructedDataObject(ConstrInfo)
        Else
            ' Returns straight away, so the FromBytes call at the end of this branch is not made
            ' for these two tags.
            If ConstrInfo.TagByte = &H46 Or ConstrInfo.TagByte = &H47 Then
                Return New EMVPrintDataObject(ConstrInfo)
            ElseIf ConstrInfo.TagByte = &H25 Then
                objResult = New PrintTextDataObject(ConstrInfo)
            ElseIf ConstrInfo.TagByte = &H7 Then
                objResult = New TextLinesDataObject(ConstrInfo)
            ElseIf ConstrInfo.TagByte = &H9 Then
                objResult = New AttributeDataObject(ConstrInfo)
            ElseIf ConstrInfo.TagByte = &H42 Then
                objResult = New NameOfApplicationDataObject(ConstrInfo)
            ElseIf ConstrInfo.TagByte = &H43 Then
                objResult = New ApplicationIDDataObject(ConstrInfo)
            ElseIf ConstrInfo.TagByte = &H45 Then
                objResult = New ReceiptParameterDataObject(ConstrInfo)
            ElseIf ConstrInfo.TagByte = &H1F Then
                If ConstrInfo.TagNumberNextByte = &H10 Then
                    objResult = New CardholderAuthenticationDataObject(ConstrInfo)
                ElseIf ConstrInfo.TagNumberNextByte = &H11 Then
                    objResult = New OnlineFlagDataObject(ConstrInfo)
                ElseIf ConstrInfo.TagNumberNextByte = &H12 Then
                    objResult = New CardTypeDataObject(ConstrInfo)
                Else
                    objResult = New NotSupportedDataObject(ConstrInfo)
                End If
            Else
                objResult = New NotSupportedDataObject(ConstrInfo)
            End If

            ' Runs after the subclass constructor, using the content list that ConstrInfo.Data
            ' holds.
            objResult.FromBytes(ConstrInfo.Data)
        End If

        Return objResult
    End Function

End Class
