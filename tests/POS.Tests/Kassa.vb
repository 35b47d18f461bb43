''' <summary>
''' The test till as the host sets it up: a fresh MariaDB database from the shipped schema and
''' Daten.sql, Settings32 pointed at it, the touch control created and initialised; every
''' SendEventData and every message box (Meldungen) is recorded.
''' </summary>
Public Class Kassa

    Public Const Datenbank As String = "mivetia_pos_test"
    Private Shared ReadOnly Sperre As New Object

    Public ReadOnly Property Control As POSTouchUserControl
    Public ReadOnly Property Client As IPOSClient32
    Public ReadOnly Property Events As New Concurrent.ConcurrentQueue(Of Tuple(Of EventDataType, Object))
    Public ReadOnly Property Meldungen As New Meldungen

    Public ReadOnly Property POS As POSClient32
        Get
            Return CType(Client, POSClient32)
        End Get
    End Property

    Public Sub New(Optional ZusatzSql As String = Nothing)
        Environment.SetEnvironmentVariable("MIVETIA_DATABASE", "MariaDB")
        SyncLock Sperre
            Ausfuehren("mysql", $"DROP DATABASE IF EXISTS {Datenbank}; CREATE DATABASE {Datenbank} CHARACTER SET utf8mb4")
            Ausfuehren(Datenbank, File.ReadAllText(Pfad("Schema.sql")))
            Ausfuehren(Datenbank, File.ReadAllText(Pfad("Daten.sql")) & ZusatzSql)
        End SyncLock
        MIVETIA.Caching.Client.CacheContainer.UIFunctions = Meldungen
        Dim Settings As New Settings32 With {.FaktVersionKontrollID = 1}
        Settings.InitialzeSQLDatabase("127.0.0.1", "mivetia", "mivetia", Datenbank, Datenbank, Path.GetTempPath())
        Settings.InitialzeKassa(1, 2, 1)
        Control = New POSTouchUserControl()
        Client = Control.POSClient
        AddHandler POS.SendEventData, Sub(Art, Daten) Events.Enqueue(Tuple.Create(CType(Art, EventDataType), Daten))
        CType(Control, IPOSTouchUserControl).Initialize(0)
        Client.SetValue("Verkaeufer", POS.VerkaeuferCollection.First(Function(v) v.ID = 2))
    End Sub

    ''' <summary>
    ''' Runs SQL; @heute (today as an OLE Automation day number), @jahr (this year) and the values
    ''' given as @1, @2, ... are parameters.
    ''' </summary>
    Public Shared Sub Ausfuehren(Db As String, Sql As String, ParamArray Werte As Object())
        Using Verbindung As New SqlOnMariaDb.MariaDbConnection("127.0.0.1", Db, "mivetia", "mivetia", 5)
            Verbindung.Open()
            Using Befehl = Verbindung.CreateCommand()
                Befehl.CommandText = Sql
                Dim Parameterliste = {New KeyValuePair(Of String, Object)("@heute", CInt(Date.Today.ToOADate)), New KeyValuePair(Of String, Object)("@jahr", Date.Today.Year)}.
                    Concat(Werte.Select(Function(w, i) New KeyValuePair(Of String, Object)("@" & (i + 1), w)))
                For Each Wert In Parameterliste
                    Dim Parameter = Befehl.CreateParameter()
                    Parameter.ParameterName = Wert.Key
                    Parameter.Value = Wert.Value
                    Befehl.Parameters.Add(Parameter)
                Next
                Befehl.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Shared Function Pfad(Name As String) As String
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(Kassa).Assembly.CodeBase).LocalPath), Name)
    End Function

    ''' <summary>
    ''' Calls a client method by path, as the host does.
    ''' </summary>
    Public Function Aufruf(Pfad As String, ParamArray Parameter As Object()) As Object
        Return Client.MethodInvoke32(Pfad, CShort(Parameter.Length), Parameter)
    End Function

    ''' <summary>
    ''' Types the text and confirms it with the given input function.
    ''' </summary>
    Public Sub Eingabe(Funktion As FunktionsType, Text As String)
        Client.SetValue("AktuelleEingabeFunktion", Funktion)
        Client.SetValue("EingabeText", Text)
        Aufruf("EingabeBestaetigen")
    End Sub

    ''' <summary>
    ''' Waits (some jobs finish on another thread) until an event of the kind arrived.
    ''' </summary>
    Public Function Erwarte(Art As EventDataType, Optional Sekunden As Integer = 5) As Object
        Dim Ende = Date.Now.AddSeconds(Sekunden)
        Do
            Dim Treffer = Events.FirstOrDefault(Function(e) e.Item1 = Art)
            If Treffer IsNot Nothing Then Return If(Treffer.Item2, True)
            Threading.Thread.Sleep(50)
        Loop While Date.Now < Ende
        Return Nothing
    End Function

    Public Function Bezahlen(Betrag As String) As Boolean
        Aufruf("AbschlussAnzeigen", POSClientBase.ArtAbschluss.StandardAbschluss)
        Client.SetValue("EingabeText", Betrag)
        Aufruf("ZahlungsmittelAuswaehlen", POS.ZahlungsmittelAuswahl.First())
        Aufruf("FunktionAusfuehren", POS.GetFunktionsButton(FunktionsType.BonAbschlussFertigstellen))
        Return True
    End Function


End Class
