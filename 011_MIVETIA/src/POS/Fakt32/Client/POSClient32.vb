Namespace POS.Fakt32.Client

    ''' <summary>
    ''' The register for Fakt32: reads the Fakt database (DataAccess32, set up by Settings32) and
    ''' hands its jobs to the host through SendEventData. The host drives it by path: MethodInvoke32
    ''' calls a method, SetValue/GetValue a property, e.g. "ParkFunktion.ParkenAktivieren".
    ''' </summary>
    <ComVisible(True)>
    <ProgId("MIVETIA.POSClient32")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComSourceInterfaces(GetType(IPOSClient32Events))>
    Public Class POSClient32
        Inherits POSClientBase
        Implements IPOSClient32

        ''' <summary>
        ''' Raised only by OnSendEventData, which passes the EventDataType as its Integer value so
        ''' the host gets a plain number.
        ''' </summary>
        Public Event SendEventData(DataType As Integer, Data As Object)

        ''' <summary>
        ''' This same instance is handed to POSDataServiceClient32 in the constructor.
        ''' NavigationsButtonsLaden therefore refills it in place instead of replacing it.
        ''' </summary>
        Private _objWarengruppen As New WarengruppenCollection
        Private _objDataServiceClient As IPOSDataServiceClient
        ''' <summary>
        ''' Starts empty, so product searches before LoadEinstellungenKassa see no external price
        ''' lists. LoadEinstellungenKassa replaces it with the lists for the settings just read.
        ''' </summary>
        Private _objFremdpreislisten As IEnumerable(Of IFremdPreisListeInfoData) = New List(Of IFremdPreisListeInfoData)

        Public Sub New()
            _objDataServiceClient = New POSDataServiceClient32(_objWarengruppen)
        End Sub

        Public Property POSTouch As Object Implements IPOSClient32.POSTouch

        Public Overrides Sub Initialisieren()
            MyBase.Initialisieren()
            ' Runs after the base initialisation, which must finish first. The option buttons are
            ' added from the database to the shared viewer.
            Optionen.OptionButtonViewer.AddOptionsButtons(DataAccess32.GetOptionsButtons())
        End Sub

#Region "IPOSClient32"

        ''' <summary>
        ''' Calls the method at MethodPath with the parameters; a Task is awaited and its result
        ''' returned. ByRef parameters come back in Parameters.
        ''' </summary>
        Public Function MethodInvoke32(MethodPath As String, ParametersCount As Short, ByRef Parameters() As Object) As Object Implements IPOSClient32.MethodInvoke32
            Dim Ziel As Object = Nothing
            ' Aufloesen sets Ziel to the object that owns the last path segment. Name receives
            ' that segment, which is then looked up on Ziel.
            Dim Name = Aufloesen(MethodPath, Ziel)
            ' Only the first ParametersCount values are used. Take returns fewer values when the
            ' array is shorter, and none for a negative count.
            Dim Werte = If(Parameters, New Object() {}).Take(ParametersCount).ToArray()
            ' Matching uses the name, ignoring case, and the number of parameters. Among overloads
            ' with the same count, the first one GetMethods returns is used.
            Dim Methode = Ziel.GetType().GetMethods(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(Function(m) String.Equals(m.Name, Name, StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters().Length = Werte.Length)
            If Methode Is Nothing Then Throw New MissingMethodException(MethodPath)
            ' Each value is converted to the type of the parameter at the same position, so the
            ' host may pass, for example, strings or integers for enums.
            Dim Argumente = Methode.GetParameters().Select(Function(p, i) Umwandeln(Werte(i), p.ParameterType)).ToArray()
            Dim Ergebnis = Methode.Invoke(Ziel, Argumente)
            Dim Aufgabe = TryCast(Ergebnis, Task)
            If Aufgabe IsNot Nothing Then
                ' On the screens' thread the job's continuations need its dispatcher: keep it running.
                Do While Not Aufgabe.IsCompleted AndAlso TypeOf Threading.SynchronizationContext.Current Is Windows.Threading.DispatcherSynchronizationContext
                    ' Each pass pushes a nested dispatcher frame. The continuation ends the frame
                    ' once the task completes, and the loop condition is then checked again.
                    Dim Frame As New Windows.Threading.DispatcherFrame()
                    Aufgabe.ContinueWith(Sub(t) Frame.Continue = False)
                    Windows.Threading.Dispatcher.PushFrame(Frame)
                Loop
                ' Blocks if the task is still running, for example off the dispatcher thread. A
                ' faulted task's exception is rethrown here.
                Aufgabe.GetAwaiter().GetResult()
                Dim ResultProperty = Aufgabe.GetType().GetProperty("Result")
                ' Only Task(Of T) has a meaningful Result. A plain Task gives Nothing to the host.
                Ergebnis = If(Methode.ReturnType.IsGenericType, ResultProperty.GetValue(Aufgabe), Nothing)
            End If
            ' Copies the converted arguments back, so values a ByRef parameter set reach the
            ' caller. Entries beyond the method's parameter count keep their values.
            For i = 0 To Argumente.Length - 1
                Parameters(i) = Argumente(i)
            Next
            Return Ergebnis
        End Function

        Public Sub SetValue(PropertyPath As String, PropertyValue As Object) Implements IPOSClient32.SetValue
            Dim Ziel As Object = Nothing
            Dim Name = Aufloesen(PropertyPath, Ziel)
            ' The property name is matched ignoring case, and the value is converted with
            ' Umwandeln before it is set.
            Dim Eigenschaft = Ziel.GetType().GetProperty(Name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If Eigenschaft Is Nothing Then Throw New MissingMemberException(PropertyPath)
            Eigenschaft.SetValue(Ziel, Umwandeln(PropertyValue, Eigenschaft.PropertyType))
        End Sub

        Public Function GetValue(PropertyPath As String) As Object Implements IPOSClient32.GetValue
            Dim Ziel As Object = Nothing
            Dim Name = Aufloesen(PropertyPath, Ziel)
            Dim Eigenschaft = Ziel.GetType().GetProperty(Name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If Eigenschaft Is Nothing Then Throw New MissingMemberException(PropertyPath)
            ' The value is returned unconverted; the host receives the property's own type.
            Return Eigenschaft.GetValue(Ziel)
        End Function

        ''' <summary>
        ''' Walks the path's properties from the client; returns the last name and its owner.
        ''' </summary>
        Private Function Aufloesen(Pfad As String, ByRef Ziel As Object) As String
            ' For example, "ParkFunktion.ParkenAktivieren" reads the property ParkFunktion from
            ' this client and returns "ParkenAktivieren" with that object as Ziel. A path without
            ' a dot leaves Ziel as the client itself.
            Dim Teile = Pfad.Split("."c)
            Ziel = Me
            For Each Teil In Teile.Take(Teile.Length - 1)
                Dim Eigenschaft = Ziel.GetType().GetProperty(Teil, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If Eigenschaft Is Nothing Then Throw New MissingMemberException(Pfad)
                Ziel = Eigenschaft.GetValue(Ziel)
            Next
            Return Teile.Last()
        End Function

        Private Shared Function Umwandeln(Wert As Object, Typ As Type) As Object
            ' ByRef parameter types are unwrapped to their element type so the conversion targets
            ' the real type.
            If Typ.IsByRef Then Typ = Typ.GetElementType()
            If Wert Is Nothing OrElse Typ.IsInstanceOfType(Wert) Then Return Wert
            ' Nullable targets convert to their underlying type; for example, Integer? converts
            ' like Integer.
            Dim Ziel = If(Nullable.GetUnderlyingType(Typ), Typ)
            ' String values are parsed by name, ignoring case. Any other value is converted to
            ' Int32 first and then mapped to the enum value.
            If Ziel.IsEnum Then Return If(TypeOf Wert Is String, [Enum].Parse(Ziel, CStr(Wert), True), [Enum].ToObject(Ziel, Convert.ToInt32(Wert)))
            ' The invariant culture makes "1.5" convert to 1.5 for Decimal or Double whatever the
            ' machine's locale.
            Return Convert.ChangeType(Wert, Ziel, Globalization.CultureInfo.InvariantCulture)
        End Function

#End Region

#Region "Data hooks"

        Protected Friend Overrides Sub OnSendEventData(DataType As EventDataType, Data As Object)
            RaiseEvent SendEventData(CInt(DataType), Data)
        End Sub

        Public Overrides Sub WritePOSLog(Text As String)
            Diagnostics.Trace.WriteLine(Text)
        End Sub

        Public Overrides ReadOnly Property DataServiceClient As IPOSDataServiceClient
            Get
                Return _objDataServiceClient
            End Get
        End Property

        Protected Overrides Function LoadEinstellungenKassa() As IEinstellungenKassa
            Dim Einstellungen As New EinstellungenKassa
            ' Date.Today is the date against which the default revenue account's expiry is
            ' checked.
            DataAccess32.ReadEinstellungenKassa(Einstellungen, Settings32.BelegkreisID, Environment.MachineName, Environment.UserName, Settings32.BenutzerID, Date.Today)
            ' ToList reads the price lists once here rather than on every product search.
            _objFremdpreislisten = DataAccess32.GetFremdPreisListenInfoData(Einstellungen).ToList()
            Return Einstellungen
        End Function

        Protected Overrides Function LoadVerkaeufer() As IEnumerable(Of IVerkaeufer)
            Return DataAccess32.GetVerkaeufer(Settings32.KassaID, EinstellungenKassa).ToList()
        End Function

        Protected Overrides Function LoadBankomatKreditkarten() As IEnumerable(Of IZahlungsmittel)
            Return DataAccess32.GetZahlungsmittel()
        End Function

        Protected Overrides Function LoadBenutzerFunktionsButtons() As IEnumerable(Of IFunktionsButton)
            ' Only accounts valid today are offered to the function buttons.
            Return DataAccess32.GetFunktionsButtons(DataAccess32.GetKontoAuswahlItems(Date.Today), EinstellungenKassa)
        End Function

        ''' <summary>
        ''' Product groups, their tree and the navigation keys of this till.
        ''' </summary>
        Protected Overrides Sub NavigationsButtonsLaden()
            Dim Neu = DataAccess32.GetWarengruppenCollection()
            ' Clear and AddRange keep the shared collection object, so the data service client
            ' sees the new groups.
            _objWarengruppen.Items.Clear()
            _objWarengruppen.Items.AddRange(Neu.Items)
            _objWarengruppen.SortierungUG = Neu.SortierungUG
            ' Must follow the refill, because the group selection tree is built from the
            ' collection's current items.
            _objWarengruppen.InitializeWarengruppenAuswahl(WarengruppenAuswahl)
            Dim Buttons = CType(NavigationsButtons, NavigationsButtonsCollection)
            Buttons.Clear()
            For Each b In DataAccess32.GetNavigationsButtons(_objWarengruppen)
                Buttons.Add(b)
            Next
            ' Runs after all buttons are added, so the initialisation sees the full set.
            Buttons.Initialize(EinstellungenKassa, DataAccess32.GetNavigationsButtonKassaDataItems(Nothing))
        End Sub

        Protected Overrides Function ProduktSuchen(Eingabetext As String) As IProduktSuchErgebniss
            Return DataAccess32.GetProduktButtons(Eingabetext, ProduktFotoCollection, _objWarengruppen, EinstellungenKassa, _objFremdpreislisten, Nothing)
        End Function

        Protected Overrides Function LoadProduktButtons(Ebene As INavigationsEbene) As IEnumerable(Of IProduktButton)
            ' Favourite keys use their own query. Other navigation keys and product keys open a
            ' group by its record ID. A search with no result gives an empty list.
            Select Case Ebene.Type
                Case NavigationsEbeneType.NavigationsButton
                    If Ebene.NavigationsButton.Type = NavigationsButtonType.Favorit Then
                        Return DataAccess32.GetProduktButtons(Ebene.NavigationsButton, ProduktFotoCollection, _objWarengruppen, EinstellungenKassa, WarengruppenAuswahl)
                    End If
                    Return GruppenProdukte(Ebene.NavigationsButton.DatensatzID)
                Case NavigationsEbeneType.ProduktButton
                    Return GruppenProdukte(Ebene.ProduktButton.DatensatzID)
                Case NavigationsEbeneType.ProduktSuche
                    Return If(ProduktSuchen(Ebene.SuchString)?.ProduktButtons, Enumerable.Empty(Of IProduktButton)())
            End Select
            Return Enumerable.Empty(Of IProduktButton)()
        End Function

        ''' <summary>
        ''' A group's subgroups as group keys, then its products.
        ''' </summary>
        Private Function GruppenProdukte(DatensatzID As Long) As IEnumerable(Of IProduktButton)
            Dim Gruppe = _objWarengruppen.GetWarengruppe(DatensatzID)
            ' An unknown record ID gives an empty list rather than an error.
            If Gruppe Is Nothing Then Return Enumerable.Empty(Of IProduktButton)()
            Dim Ergebnis As New List(Of IProduktButton)
            Dim Item = WarengruppenAuswahl.GetItem(DatensatzID)
            ' Subgroup keys are added only for a top-level group, where UntergruppenID is 0, that
            ' has a tree entry.
            If Item IsNot Nothing AndAlso Gruppe.UntergruppenID = 0 Then Ergebnis.AddRange(Item.Children.Select(Function(c) c.ToProduktButton()))
            ' For a top-level group with children, products belonging to one of those subgroups
            ' are dropped, so they appear only behind their subgroup key. For example, with child
            ' group 12 under group 10, a product in group 12 is hidden and one directly in group
            ' 10 is shown.
            Ergebnis.AddRange(DataAccess32.GetProduktButtons(Gruppe.ArtikelgruppenID, Gruppe.UntergruppenID, ProduktFotoCollection, _objWarengruppen, EinstellungenKassa).
                              Where(Function(p) Gruppe.UntergruppenID <> 0 OrElse Item Is Nothing OrElse Item.Children.Count = 0 OrElse Not Item.Children.Any(Function(c) c.ID = p.WarengruppenID)))
            Return Ergebnis
        End Function

        Friend Overrides Function LoadTischBereiche() As IEnumerable(Of ITischBereich)
            Return DataAccess32.GetTischBereiche()
        End Function

        Friend Overrides Function LoadGeparkteBons() As IEnumerable(Of IGeparkterBon)
            Return DataAccess32.GetGeparkteBons(EinstellungenKassa)
        End Function

        Public Overrides Function GetKassastand() As Task(Of Decimal)
            ' Tagesdatum is read on the calling thread before Task.Run, so the query uses the date
            ' as it was at the time of the call.
            Dim Datum = Tagesdatum
            ' EinstellungenKassa is read inside the lambda, so it is taken on the worker thread
            ' when the task runs.
            Return Task.Run(Function() DataAccess32.GetKassastand(EinstellungenKassa, Datum, EinstellungenKassa.BelegkreisID))
        End Function

        Public Overrides Function GetTagBereitsAbgeschlossen(Datum As Date) As Boolean
            ' Returns True when a non-cancelled day-end movement exists for this receipt circle
            ' and date.
            Return DataAccess32.GetTagBereitsAbgeschlossen(Datum, EinstellungenKassa.BelegkreisID)
        End Function

        Public Overrides Function GetAdmin() As Task(Of IVerkaeufer)
            Return Task.Run(Function() DataAccess32.GetAdmin())
        End Function

        Public Overrides Function GetPOSBelegInfo(Lieferscheine As Boolean, Kunde As IKundeSuchergebnis, Datum As Date, BelegartInfo As BelegartInfo) As Task(Of IEnumerable(Of IPOSBelegInfo))
            Return Task.Run(Function() DataAccess32.GetPOSBelegInfo(Lieferscheine, EinstellungenKassa.BelegkreisID, Kunde, Datum, BelegartInfo, EinstellungenKassa))
        End Function

        Protected Overrides Function LoadKundenNotizen(KundenID As Long) As String
            Return DataAccess32.GetKundenNotizen(KundenID)
        End Function

        Public Overrides Function GetLeerzeilenLaufkundschaft() As Task(Of Integer)
            Return Task.Run(Function() DataAccess32.GetAnzahlLeerzeilenLaufkundschaft())
        End Function

        Public Overrides Function GetNavigationsButtonKassaDataItems() As Task(Of IEnumerable(Of INavigationsButtonKassaDataItem))
            ' Passing Nothing gives the same item query as the one used when the navigation
            ' buttons are initialised.
            Return Task.Run(Function() DataAccess32.GetNavigationsButtonKassaDataItems(Nothing))
        End Function

        Protected Friend Overrides Sub OnNavigationsButtonsAdminModus(KassaDataItems As List(Of INavigationsButtonKassaDataItem), Filiallager As List(Of IFiliallager), Belegkreise As List(Of IKassaBelegkreis))
            DataAccess32.OnNavigationsButtonsAdminModus(KassaDataItems, Filiallager, Belegkreise)
        End Sub

#End Region

    End Class

End Namespace
