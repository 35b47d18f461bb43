' Holds the process-wide connection and till settings that DatabaseConnection32 reads when it
' creates connections. A COM client creates an instance, sets FaktVersionKontrollID, then calls
' InitialzeJETDatabase or InitialzeSQLDatabase, and InitialzeKassa. Instance methods write only
' Shared properties, so every instance sees the values of the most recent call.
Imports System.Data.SqlClient

Namespace POS.Fakt32.Data

    ''' <summary>
    ''' With ClassInterfaceType.None, COM callers reach members only through ISettings32; the Friend
    ''' shared properties stay invisible to them.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("2D2C80E8-1193-4186-9AD1-282B77F2C20F")>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class Settings32
        Implements ISettings32

        ''' <summary>
        ''' Set only by the two database initialize methods and False by default; every Jet or SQL
        ''' Server decision in DatabaseConnection32 reads it.
        ''' </summary>
        Friend Shared Property UseSQLServer As Boolean
        Friend Shared Property JETFileName As String
        Friend Shared Property JETFileNameBenutzer As String
        Friend Shared Property SQLServerName As String
        Friend Shared Property SQLDatabaseName As String
        Friend Shared Property SQLDatabaseNameBenutzer As String
        Friend Shared Property SQLUserName As String
        Friend Shared Property SQLUserPassword As String

        Friend Shared Property PictureDirectory As String

        Friend Shared Property KassaID As Integer
        Friend Shared Property BenutzerID As Integer
        Friend Shared Property BelegkreisID As Integer

        ''' <summary>
        ''' The caller's FaktVersionKontrollID must equal this value, 1, before either database
        ''' initialize method will run.
        ''' </summary>
        Private Const TouchVersionKontrollID As Integer = 1

        ''' <summary>
        ''' Starts at 0, so the version check fails until the caller sets it to 1.
        ''' </summary>
        Private _FaktVersionKontrollID As Integer = 0

#Region "Public Konstrucktors and Methods"

        ''' <summary>
        ''' Example: if the value is left at 0, then 1 &lt;&gt; 0 and the method throws, asking the
        ''' user to restart the program to finish an update.
        ''' </summary>
        Private Sub CheckVersionskonflikt()
            If TouchVersionKontrollID <> Me.FaktVersionKontrollID Then
                Throw New Exception("Versionskonflikt! Bitte beenden Sie MIVETIA-Fakt und starten Sie MIVETIA-Fakt neu, um den Update-Vorgang abzuschließen!")
            End If
        End Sub

        Public Sub InitialzeJETDatabase(ByVal FileName As String, ByVal PictureDirectory As String) Implements ISettings32.InitialzeJETDatabase
            CheckVersionskonflikt()
            Settings32.UseSQLServer = False
            Settings32.JETFileName = FileName
            ' The user database path is derived from the main file's folder rather than passed in.
            Settings32.JETFileNameBenutzer = GetFileName_BenutzerDB(FileName)

            Settings32.PictureDirectory = PictureDirectory
        End Sub

        Private Shared Function GetFileName_BenutzerDB(ByVal DatenBank_Filename As String) As String
            ' Example: "C:\Daten\Kopien\Fakt.mdb" gives "C:\Daten\Kopien\Benutzer.mdb". That
            ' contains "\Kopien\", and removing "Kopien\" leaves "C:\Daten\Benutzer.mdb". Contains
            ' is case-sensitive, and Replace removes every occurrence.
            Dim BenutzerDB As String = IO.Path.Combine(IO.Path.GetDirectoryName(DatenBank_Filename), "Benutzer.mdb")
            If BenutzerDB.Contains("\Kopien\") Then BenutzerDB = BenutzerDB.Replace("Kopien\", "")
            Return BenutzerDB
        End Function

        ''' <summary>
        ''' The Jet values from an earlier call remain but go unused once UseSQLServer is True. An
        ''' empty UserName later selects integrated security.
        ''' </summary>
        Public Sub InitialzeSQLDatabase(ByVal ServerName As String, ByVal UserName As String, ByVal Password As String, DatabaseName As String, DatabaseNameBenutzer As String, ByVal PictureDirectory As String) Implements ISettings32.InitialzeSQLDatabase
            CheckVersionskonflikt()
            Settings32.UseSQLServer = True
            Settings32.SQLServerName = ServerName
            Settings32.SQLUserName = UserName
            Settings32.SQLUserPassword = Password
            Settings32.SQLDatabaseName = DatabaseName
            Settings32.SQLDatabaseNameBenutzer = DatabaseNameBenutzer

            Settings32.PictureDirectory = PictureDirectory
        End Sub

        ''' <summary>
        ''' Runs no version check; the values are only stored for later readers.
        ''' </summary>
        Public Sub InitialzeKassa(ByVal KassaID As Integer, ByVal BenutzerID As Integer, ByVal BelegkreisID As Integer) Implements ISettings32.InitialzeKassa
            Settings32.KassaID = KassaID
            Settings32.BenutzerID = BenutzerID
            Settings32.BelegkreisID = BelegkreisID
        End Sub

#End Region

        Public Property FaktVersionKontrollID As Integer Implements ISettings32.FaktVersionKontrollID
            Get
                Return _FaktVersionKontrollID
            End Get
            Set(value As Integer)
                _FaktVersionKontrollID = value
            End Set
        End Property
    End Class
End Namespace
