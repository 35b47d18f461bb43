' COM-visible product contract with ID, full product number, short text, sale and purchase prices,
' DB and standard discount.
Imports System.Runtime.InteropServices

<ComVisible(True)>
Public Interface IProduktInfo32_DTO
    Property ID As Integer
    Property VollstaendigeProduktnummer As String
    Property Kurztext As String
    Property VKNetto As Double
    Property VKBrutto As Double
    Property EKNetto As Double
    Property DB As Double
    Property StandardRabatt As Double
End Interface
