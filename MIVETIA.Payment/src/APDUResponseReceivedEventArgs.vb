''' <summary>
''' Event argument that pairs an APDUResponse with an APDU, both given to the constructor and kept
''' in separate fields. The constructor sets them through the property setters, so neither is
''' checked for Nothing and either can be reassigned afterwards.
''' </summary>
Public Class APDUResponseReceivedEventArgs
    Inherits EventArgs

    Private _objAPDUResponseBlock As APDUResponse
    Private _objAPDUBlock As APDU

    Public Property APDUResponseBlock As APDUResponse
        Get
            Return _objAPDUResponseBlock
        End Get
        Set(value As APDUResponse)
            _objAPDUResponseBlock = value
        End Set
    End Property

    Public Property APDUBlock As APDU
        Get
            Return _objAPDUBlock
        End Get
        Set(value As APDU)
            _objAPDUBlock = value
        End Set
    End Property

    Public Sub New(ResponseBlock As APDUResponse, APDUBlock As APDU)
        Me.APDUResponseBlock = ResponseBlock
        Me.APDUBlock = APDUBlock
    End Sub

End Class
