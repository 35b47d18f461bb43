' Carries one address record across the COM boundary as a plain property bag and converts it into
' the client's contact contracts. Both shared converters use the same guard: a null record or an
' ID of zero or below yields Nothing. Otherwise ID becomes FaktAdressenId and Name becomes Title,
' and the properties variant also copies street, postcode, city and country. The email check
' compares a given address with the main address and then with each contact-person address,
' ignoring case.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports MIVETIA.MaxxClient.DataContracts
<Guid("FAB8C7A8-3D33-48CA-873E-9E593B487040"), _
ClassInterface(ClassInterfaceType.None), _
ComVisible(True)>
Public Class AddressInfo32_DTO : Implements IAddressInfo32_DTO
    Public Property ID() As Integer Implements IAddressInfo32_DTO.ID
    Public Property Name() As String Implements IAddressInfo32_DTO.Name
    Public Property Strasse() As String Implements IAddressInfo32_DTO.Strasse
    Public Property Postleitzahl() As String Implements IAddressInfo32_DTO.Postleitzahl
    Public Property Ort() As String Implements IAddressInfo32_DTO.Ort
    Public Property Land() As String Implements IAddressInfo32_DTO.Land
    Public Property EmailAddress() As String Implements IAddressInfo32_DTO.EmailAddress
    ''' <summary>
    ''' Starts as an empty list, so on a fresh instance the add and lookup methods can iterate it
    ''' without a null check.
    ''' </summary>
    Public Property ContactPerson_EmailAddresses() As New List(Of String) Implements IAddressInfo32_DTO.ContactPerson_EmailAddresses

    Public Sub AddContactPersonEmailAddress(emailAddress As String) Implements IAddressInfo32_DTO.AddContactPersonEmailAddress
        If Not Me.ContactPerson_EmailAddresses.Contains(emailAddress) Then
            Me.ContactPerson_EmailAddresses.Add(emailAddress)
        End If
    End Sub

    Public Shared Function ToMaxxKontaktInfo(addressInfo32 As IAddressInfo32_DTO) As KontaktInfo
        If addressInfo32 Is Nothing OrElse addressInfo32.ID <= 0 Then
            Return Nothing
        End If
        Return New KontaktInfo With {.FaktAdressenId = addressInfo32.ID,
                                    .Title = addressInfo32.Name}
    End Function

    Public Shared Function ToMaxxKontaktPropertiesInfo(addressInfo32 As IAddressInfo32_DTO) As KontaktPropertiesInfo
        If addressInfo32 Is Nothing OrElse addressInfo32.ID <= 0 Then
            Return Nothing
        End If
        Return New KontaktPropertiesInfo With {.FaktAdressenId = addressInfo32.ID,
                                    .Title = addressInfo32.Name,
                                    .Street = addressInfo32.Strasse,
                                    .PostCode = addressInfo32.Postleitzahl,
                                    .City = addressInfo32.Ort,
                                    .Country = addressInfo32.Land}
    End Function

    Public Shared Function EmailAdresseIstVorhanden(Kontakt As IAddressInfo32_DTO, EmailAdresse As String) As Boolean
        ' EmailAdresse must not be Nothing because Equals is called on it; a Nothing main address
        ' simply does not match.
        If EmailAdresse.Equals(Kontakt.EmailAddress, StringComparison.InvariantCultureIgnoreCase) Then Return True
        For Each ContactPerson_EmailAdresse As String In Kontakt.ContactPerson_EmailAddresses
            If EmailAdresse.Equals(ContactPerson_EmailAdresse, StringComparison.InvariantCultureIgnoreCase) Then Return True
        Next
        Return False
    End Function
End Class
