' Carries one product record across the COM boundary and converts it into the client's product
' contracts. Both converters return Nothing for a null record or an ID of zero or below. Otherwise
' ID becomes FaktArtikelId and the full product number becomes Title. The properties variant also
' copies the short text and the five price figures unchanged.
Option Explicit On
Option Strict On

Imports MIVETIA.MaxxClient.DataContracts
Imports System.Runtime.InteropServices
<Guid("4CBB639E-B9D8-4664-87F7-ED896590A7A8"), _
ClassInterface(ClassInterfaceType.None), _
ComVisible(True)>
Public Class ProduktInfo32_DTO : Implements IProduktInfo32_DTO
    Public Property ID() As Integer Implements IProduktInfo32_DTO.ID
    Public Property VollstaendigeProduktnummer() As String Implements IProduktInfo32_DTO.VollstaendigeProduktnummer
    Public Property Kurztext() As String Implements IProduktInfo32_DTO.Kurztext

    Public Property VKNetto() As Double Implements IProduktInfo32_DTO.VKNetto
    Public Property VKBrutto() As Double Implements IProduktInfo32_DTO.VKBrutto
    Public Property EKNetto() As Double Implements IProduktInfo32_DTO.EKNetto
    Public Property DB() As Double Implements IProduktInfo32_DTO.DB
    Public Property StandardRabatt() As Double Implements IProduktInfo32_DTO.StandardRabatt

    Public Shared Function ToMaxxProduktInfo(produktInfo32 As IProduktInfo32_DTO) As ProduktInfo
        ' Example: a record with ID 0, as a freshly created DTO has, yields Nothing rather than a
        ' product with FaktArtikelId 0.
        If produktInfo32 Is Nothing OrElse produktInfo32.ID <= 0 Then
            Return Nothing
        End If
        Return New ProduktInfo With {.FaktArtikelId = produktInfo32.ID,
                                    .Title = produktInfo32.VollstaendigeProduktnummer}
    End Function

    Public Shared Function ToMaxxProduktPropertiesInfo(produktInfo32 As IProduktInfo32_DTO) As ProduktPropertiesInfo
        If produktInfo32 Is Nothing OrElse produktInfo32.ID <= 0 Then
            Return Nothing
        End If
        ' Values are copied one to one and no price is recomputed, so VKBrutto is not checked
        ' against VKNetto.
        Return New ProduktPropertiesInfo With {.FaktArtikelId = produktInfo32.ID,
                                    .Title = produktInfo32.VollstaendigeProduktnummer,
                                    .Kurztext = produktInfo32.Kurztext,
                                    .VKNetto = produktInfo32.VKNetto,
                                    .VKBrutto = produktInfo32.VKBrutto,
                                    .EKNetto = produktInfo32.EKNetto,
                                    .DB = produktInfo32.DB,
                                    .StandardRabatt = produktInfo32.StandardRabatt}
    End Function

End Class
