''' <summary>
''' Stellt einen Registrierungs-APDU.
''' </summary>
Public Class RegistrationAPDU
    Inherits APDU

    Private _strPassword As String

    ''' <summary>
    ''' Registrierungsdaten erstellen.
    ''' </summary>
    ''' <param name="Password">Passwort</param>
    Public Sub New(ByVal Password As String)
        ' Registration always asks for the master role through GrantMaster.
        MyBase.New(APDUType.Registration, &H6, &H0)
        _strPassword = Password
        GrantMaster = True
    End Sub

    Public Overrides Function GetBytes() As System.Collections.Generic.List(Of Byte)

        Dim zList As New List(Of Byte)
        zList.AddRange(MyBase.GetBytes())

        ' 0
        zList.Add(&HE)

        'Passwort hinzufügen
        If (_strPassword = "") OrElse (Not _strPassword.Length = 6) Then
            ' This overwrites the field, so later GetBytes calls send "000000" as well.
            _strPassword = "000000"
        End If
        Dim PasswordBCD As List(Of Byte) = BCD.StringToBCD(_strPassword)
        zList.AddRange(PasswordBCD)

        ' CONFIG BYTE Welche Eigenschaften stellen wir Ein?
        Dim config As Byte = 0
        config = config Or 2 'WWS oder herstellerspezifische Administrationssoftware is connected
        config = config Or 4 ' Accept all cards
        config = config Or 8 'ECR Protokoll-Druck an.
        config = config Or 16 'Nur bargeldlose Updates.
        config = config Or 32 'Unterstütztung erweiterter Antwortdaten.
        config = config Or 128 ' Unterstützung der Erweiterten Daten in der 04 0F-Zeitphase
        zList.Add(config)

        ' CONFIG BYTE 2
        zList.Add(9)
        ' CONFIG BYTE 3 
        zList.Add(&H78) 'TLV Schema 01
        ' CONFIG BYTE 4 
        zList.Add(&H6)
        ' CONFIG BYTE 5 
        zList.Add(&H6)
        ' CONFIG BYTE 6 
        zList.Add(&H26) 'TLV Schema aktiv Tankstelle!
        ' CONFIG BYTE 7 
        zList.Add(4)
        ' CONFIG BYTE 8 
        zList.Add(&HA)
        ' CONFIG BYTE 9 
        zList.Add(2)
        ' CONFIG BYTE 10
        zList.Add(&H6)
        ' CONFIG BYTE 11
        zList.Add(&HD3) 'Bezahlanimation an.

        Return zList
    End Function

End Class
