' Parses an intermediate status message in a fixed order: a status byte, then an optional BCD
' timeout byte, then an optional block. That block's first byte is skipped and the rest is read as
' a TLV container. Text lines inside its first constructed object are joined into DisplayText.
' Missing parts leave TimeoutMinutes and DisplayText as Nothing.
Imports System.Collections.Generic
Imports System.Text

Public Class IntermediateStatusInformation
    Inherits APDU

    Private _byteStatusCode As Byte

    Public ReadOnly Property StatusCode As Byte
        Get
            Return _byteStatusCode
        End Get
    End Property

    Public Sub New()
        MyBase.New(APDUType.IntermediateStatusInformation, 4, 255)
    End Sub

    Public Overrides Sub FromBytes(Data As List(Of Byte))
        MyBase.FromBytes(Data)

        _byteStatusCode = Data(0)
        Data.RemoveAt(0)

        If (Data.Count > 0) Then
            Dim strMinutes As String = BCD.BCDToString(New Byte() {Data(0)}.ToList(), "")
            _intTimeoutMinutes = CInt(strMinutes)
            Data.RemoveAt(0)
        End If

        If (Data.Count > 0) Then
            ' The byte in front of the TLV data is dropped unread; GetTLVContainer then gets
            ' everything that is left.
            Data.RemoveAt(0)
            Dim objTLVContainer As TLVContainer = TLVContainer.GetTLVContainer(Data)

            If (objTLVContainer.DataObjects.Count > 0) Then
                If objTLVContainer.DataObjects(0).DatObjectID = DataObjectID.Constructed Then
                    Dim objConstructedDataObject = DirectCast(objTLVContainer.DataObjects(0), ConstructedDataObject)

                    Dim sb As New StringBuilder(100)

                    ' Only TextLines sub-objects are used, joined by single spaces, so lines "A"
                    ' and "B" give "A B"; other sub-objects are ignored.
                    For Each objDataObject In objConstructedDataObject.SubDataObjects.Where(Function(o) o.DatObjectID = DataObjectID.TextLines)
                        If sb.Length > 0 Then
                            sb.Append(" ")
                        End If
                        sb.Append(DirectCast(objDataObject, TextLinesDataObject).ASCIIText)
                    Next

                    _strDisplayText = sb.ToString()
                End If
            End If
        End If

    End Sub
    Private _intTimeoutMinutes As Integer? = Nothing
    Public ReadOnly Property TimeoutMinutes As Integer?
        Get
            Return _intTimeoutMinutes
        End Get
    End Property

    Private _strDisplayText As String = Nothing

    Public ReadOnly Property DisplayText As String
        Get
            Return _strDisplayText
        End Get
    End Property

End Class
