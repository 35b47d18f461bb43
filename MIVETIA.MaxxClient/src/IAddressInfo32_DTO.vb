' COM-visible address contract; its ID and EmailAddress decide whether DocumentListDataService
' updates a contact's e-mail without asking.
Imports System.Runtime.InteropServices

<ComVisible(True)>
Public Interface IAddressInfo32_DTO
    Property ID As Integer
    Property Name As String
    Property Strasse As String
    Property Postleitzahl As String
    Property Ort As String
    Property Land As String
    Property EmailAddress As String
    Property ContactPerson_EmailAddresses As List(Of String)
    Sub AddContactPersonEmailAddress(emailAddress As String)
End Interface
