''' <summary>
''' Names the kinds of data object, from Constructed as 0 to ApplicationIDDataObject as 10.
''' </summary>
Public Enum DataObjectID
    Constructed = 0
    NotSupported = 1
    PrintText = 2
    TextLines = 3
    CardholderAuthentication = 4
    CardType = 5
    EMVPrintData = 6
    NameOfApplication = 7
    ReceiptParameterDataObject = 8
    OnlineFlagDataObject = 9
    ApplicationIDDataObject = 10
End Enum
