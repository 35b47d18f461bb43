''' <summary>
''' Describes a message that reports its APDU kind and serializes itself to a byte list.
''' </summary>
Public Interface IAPDU
    Property APDUType As APDUType
    Function GetBytes() As List(Of Byte)
End Interface
