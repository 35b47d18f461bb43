''' <summary>
''' The library's log file. Its path is the setting RKSVLogFile (appSettings of the program's configuration),
''' else MIVETIA.POS.RKSV.log in the temp folder.
''' </summary>
Public NotInheritable Class Log

    Private Shared ReadOnly WriteLock As New Object()

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property FileName As String
        Get
            Return If(ConfigurationManager.AppSettings("RKSVLogFile"), IO.Path.Combine(IO.Path.GetTempPath(), "MIVETIA.POS.RKSV.log"))
        End Get
    End Property

    Public Shared Sub Write(Text As String)
        SyncLock WriteLock
            IO.File.AppendAllText(FileName, $"{Date.Now:yyyy-MM-dd HH:mm:ss} {Text}{Environment.NewLine}")
        End SyncLock
    End Sub

    Public Shared Sub Write(Ex As Exception)
        Write(Ex.ToString())
    End Sub

    Public Shared Sub Write(Beleg As IBelegdaten)
        Write($"Beleg {Beleg.KassenID}/{Beleg.Belegnummer} {Beleg.Art} {Beleg.Belegdatum:s} Normal {Beleg.BetragNormal} Ermäßigt1 {Beleg.BetragErmaessigt1} Ermäßigt2 {Beleg.BetragErmaessigt2} Null {Beleg.BetragNull} Besonders {Beleg.BetragBesonders} Umsatz {Beleg.UmsatzZaehler}")
    End Sub

End Class
