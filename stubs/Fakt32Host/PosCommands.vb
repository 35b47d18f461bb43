' The host's POS jobs, run as the host runs them: Settings32 and the touch control by their names,
' IPOSClient32 late bound (MethodInvoke32/SetValue/GetValue by path), every SendEventData printed.
' The screens are WPF and stay away under Mono; the register runs without them. Commands share one
' run, joined by "+" (Settings32 holds the database for the run), e.g.:
'   PosDatenbank 127.0.0.1 mivetia mivetia mivetia_pos + PosKassa 1 2 1 + PosVerkaeufer 2 +
'   PosArtikel 100 2 + PosArtikel 300 + PosBezahlen 20
' (MIVETIA_DATABASE=MariaDB puts the SQL Server data on MariaDB.)
Partial Public Module HostCommands

    Private _posControl As Object

    Private ReadOnly Property PosClient As Object
        Get
            Return _posControl.POSClient
        End Get
    End Property

    ''' <summary>PosDatenbank server user password database [user database] [picture folder]</summary>
    Public Sub PosDatenbank(args As String())
        Dim Settings = CreateObject("MIVETIA.POS.Fakt32.Data.Settings32")
        Settings.FaktVersionKontrollID = 1
        Settings.InitialzeSQLDatabase(args(0), args(1), args(2), args(3), PosArg(args, 4, args(3)), PosArg(args, 5, IO.Path.GetTempPath()))
        PosWeiter(args)
    End Sub

    ''' <summary>PosKassa till user receipt-circle [mode 0 desktop, 1 tablet, 2 smartphone]</summary>
    Public Sub PosKassa(args As String())
        CreateObject("MIVETIA.POS.Fakt32.Data.Settings32").InitialzeKassa(CInt(args(0)), CInt(args(1)), CInt(args(2)))
        ' The register's messages are routed here instead of to a window. UIFunctions is a static
        ' property set by reflection, so every message the register raises for the rest of the
        ' process goes to KonsoleMeldungen.
        Type.GetType("MIVETIA.Caching.Client.CacheContainer, MIVETIA").GetProperty("UIFunctions").SetValue(Nothing, New KonsoleMeldungen)
        _posControl = CreateObject("MIVETIA.POSTouchUserControl")
        Dim Ereignis = PosClient.GetType().GetEvent("SendEventData")
        Ereignis.AddEventHandler(PosClient, [Delegate].CreateDelegate(Ereignis.EventHandlerType, GetType(HostCommands).GetMethod(NameOf(OnSendEventData), BindingFlags.NonPublic Or BindingFlags.Static)))
        _posControl.Initialize(CInt(PosArg(args, 3, "0")))
        Console.WriteLine("Kassa bereit: {0} Verkäufer, Bildschirm {1}", PosClient.VerkaeuferCollection.Count, If(_posControl.View Is Nothing, "(kein WPF)", _posControl.View.GetType().Name))
        PosWeiter(args)
    End Sub

    ''' <summary>PosVerkaeufer seller ID</summary>
    Public Sub PosVerkaeufer(args As String())
        For Each Verkaeufer In PosClient.GetValue("VerkaeuferCollection")
            If Verkaeufer.ID = CLng(args(0)) Then PosClient.SetValue("Verkaeufer", Verkaeufer)
        Next
        PosWeiter(args)
    End Sub

    ''' <summary>PosArtikel number [quantity]: typed on the keypad and confirmed</summary>
    Public Sub PosArtikel(args As String())
        If args.Length > 1 AndAlso args(1) <> "+" Then PosEingabe("MengeEingeben", args(1))
        PosEingabe("ProduktEingeben", args(0))
        PosWeiter(args)
    End Sub

    ''' <summary>PosBezahlen amount: closing, cash, receipt finished (the host then writes and prints it)</summary>
    Public Sub PosBezahlen(args As String())
        PosInvoke("AbschlussAnzeigen", "StandardAbschluss")
        PosClient.SetValue("EingabeText", args(0))
        PosInvoke("ZahlungsmittelAuswaehlen", PosClient.GetValue("ZahlungsmittelAuswahl")(0))
        PosInvoke("FunktionAusfuehren", PosInvoke("GetFunktionsButton", "BonAbschlussFertigstellen"))
        Dim Ende = Date.Now.AddSeconds(5)
        Do Until CBool(PosClient.GetValue("AbschlussFertig")) OrElse Date.Now > Ende
            Threading.Thread.Sleep(50)
        Loop
        PosWeiter(args)
    End Sub

    Public Sub PosNeuerBeleg(args As String())
        PosInvoke("NeuerBarverkauf")
        PosWeiter(args)
    End Sub

    Private Sub PosEingabe(Funktion As String, Text As String)
        PosClient.SetValue("AktuelleEingabeFunktion", Funktion)
        PosClient.SetValue("EingabeText", Text)
        PosInvoke("EingabeBestaetigen")
    End Sub

    Private Function PosInvoke(Pfad As String, ParamArray Parameter As Object()) As Object
        Return PosClient.MethodInvoke32(Pfad, CShort(Parameter.Length), Parameter)
    End Function

    Private Function PosArg(args As String(), index As Integer, preset As String) As String
        Return If(args.Length > index AndAlso args(index) <> "+", args(index), preset)
    End Function

    ''' <summary>Runs the command after "+", in this run.</summary>
    Private Sub PosWeiter(args As String())
        Dim rest = args.SkipWhile(Function(a) a <> "+").Skip(1).ToArray()
        If rest.Length = 0 Then Return
        Try
            GetType(HostCommands).GetMethod(rest(0), BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase).Invoke(Nothing, {rest.Skip(1).ToArray()})
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>What the register hands to the host: its kind and a line about its data.</summary>
    Private Sub OnSendEventData(DataType As Integer, Data As Object)
        Dim Art = [Enum].GetName(Type.GetType("MIVETIA.POS.Fakt32.Client.EventDataType, MIVETIA"), DataType)
        Dim Text As String
        Try
            If Data Is Nothing Then
                Text = ""
            ElseIf Data.GetType().GetProperty("Beleg") IsNot Nothing AndAlso Data.Beleg IsNot Nothing Then
                Text = String.Format("Summe {0:0.00}, Zahlungen: {1}", Data.Beleg.GesamtSumme,
                                     String.Join(", ", CType(Data.Beleg.Zahlungsdaten, IEnumerable).Cast(Of Object).Select(Function(z) String.Format("{0} {1:0.00}", z.Text, z.Betrag))))
            ElseIf Data.GetType().GetProperty("GesamtSumme") IsNot Nothing Then
                Text = String.Format("Summe {0:0.00}, offen {1:0.00}", Data.GesamtSumme, Data.OffenerBetrag)
            ElseIf Data.GetType().GetProperty("Menge") IsNot Nothing Then
                Text = String.Format("{0} x {1} {2:0.00} = {3:0.00}", Data.Menge, Data.Text, Data.Preis, Data.Betrag)
            Else
                Text = Data.ToString()
            End If
        Catch ex As MissingMemberException
            Text = Data.ToString()
        End Try
        Console.WriteLine("SendEventData {0} ({1}) {2}", Art, DataType, Text)
    End Sub

    ''' <summary>The register's message boxes on the console; questions are answered Yes.</summary>
    Private Class KonsoleMeldungen
        Implements MIVETIA.IUserInterfaceFunctions

        Private Function Zeigen(Text As String) As Boolean
            Console.WriteLine("Meldung: " & Text)
            ' Every overload returns True straight away and nobody answers, including OK/Cancel
            ' and error boxes, so no message stops or cancels the register's flow. A real WPF
            ' message box, by contrast, blocks until the user clicks a button.
            Return True
        End Function
        Public Function ShowMessageBox(messageBoxText As String) As Boolean Implements MIVETIA.IUserInterfaceFunctions.ShowMessageBox
            Return Zeigen(messageBoxText)
        End Function
        Public Function ShowMessageBoxError(messageBoxText As String) As Boolean Implements MIVETIA.IUserInterfaceFunctions.ShowMessageBoxError
            Return Zeigen(messageBoxText)
        End Function
        Public Function ShowMessageBoxError(messageBoxText As String, FocusElement As Object) As Boolean Implements MIVETIA.IUserInterfaceFunctions.ShowMessageBoxError
            Return Zeigen(messageBoxText)
        End Function
        Public Function ShowMessageBoxOKCancel(messageBoxText As String) As Boolean Implements MIVETIA.IUserInterfaceFunctions.ShowMessageBoxOKCancel
            Return Zeigen(messageBoxText)
        End Function
        Public Function ShowMessageBox(messageBoxText As String, messageBoxButton As MIVETIA.IUserInterfaceFunctions.MessageBoxButton, messageBoxImage As MIVETIA.IUserInterfaceFunctions.MessageBoxIcon) As Boolean Implements MIVETIA.IUserInterfaceFunctions.ShowMessageBox
            Return Zeigen(messageBoxText)
        End Function
        Public Function ShowMessageBox(messageBoxText As String, messageBoxButton As MIVETIA.IUserInterfaceFunctions.MessageBoxButton, messageBoxImage As MIVETIA.IUserInterfaceFunctions.MessageBoxIcon, FocusedElement As Object) As Boolean Implements MIVETIA.IUserInterfaceFunctions.ShowMessageBox
            Return Zeigen(messageBoxText)
        End Function
        Public Function ShowMessageBoxInfo(messageBoxText As String) As Boolean Implements MIVETIA.IUserInterfaceFunctions.ShowMessageBoxInfo
            Return Zeigen(messageBoxText)
        End Function
        Public Function ShowMessageBoxYesNo(messageBoxText As String) As Boolean Implements MIVETIA.IUserInterfaceFunctions.ShowMessageBoxYesNo
            Return Zeigen(messageBoxText)
        End Function
        Public Function ShowMessageBoxYesNo(messageBoxText As String, ErrorIcon As Boolean, MessageBoxFocus As MIVETIA.IUserInterfaceFunctions.MessageBoxFocus) As Boolean Implements MIVETIA.IUserInterfaceFunctions.ShowMessageBoxYesNo
            Return Zeigen(messageBoxText)
        End Function
        Public Function ShowMessageBoxYesNo(messageBoxText As String, ErrorIcon As Boolean) As Boolean Implements MIVETIA.IUserInterfaceFunctions.ShowMessageBoxYesNo
            Return Zeigen(messageBoxText)
        End Function
        Public Sub ShowException(ex As Exception) Implements MIVETIA.IUserInterfaceFunctions.ShowException
            Zeigen(ex.Message)
        End Sub
    End Class

End Module
