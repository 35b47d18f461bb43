Imports System.Collections.ObjectModel
Imports System.ComponentModel.DataAnnotations

Namespace POS.Touch

    ''' <summary>
    ''' Klasse zur Darstellung der Navigationsbuttons. In Verbindung mit POSNavigations, -Items und -TypeSelector
    ''' </summary>
    ''' <remarks>
    ''' Die View dazu befindet sich in MIVETIAProjekteWPF.POS.views
    ''' </remarks>
    Public Class NavigationsButtonKassaItem

        Inherits ObjectBase
        Implements INavigationsButtonKassaItem

        #Region "private constant values"

        Private Const _strAlleKassen As String = "alle Kassen"
        Private Const _strKassa As String = "Kassa"
        Private Const _strFiliale As String = "alle Kassen Filiale"

        #End Region

        #Region "private fields"

        ''' <summary>
        ''' Branch ID used by register children when the root has no branch level. It stays 0
        ''' otherwise.
        ''' </summary>
        Private _TempLngFiliallagerID As Long = 0
        Private _intKassaNummer As Integer
        Private _lngBelegkreisID As Long = 0
        Private _booChecked As Boolean = False
        Private _objChildren As New ObservableCollection(Of INavigationsButtonKassaItem)
        Private _lngFiliallagerID As Long = 0

        Private _objParent As INavigationsButtonKassaItem
        Private _strText As String = String.Empty

        #End Region

        #Region "public events"

        Public Event CheckedChanged As EventHandler(Of EventArgs) Implements INavigationsButtonKassaItem.CheckedChanged

        Public Event KassenAuswahlTextChanged As EventHandler(Of EventArgs) Implements INavigationsButtonKassaItem.KassenAuswahlTextChanged

        #End Region

        #Region "ctors"

        ''' <summary>
        ''' Public entry point that builds the whole tree from the root. NavigationsButtonID selects
        ''' which data rows decide the ticks.
        ''' </summary>
        Public Sub New(KassaDataItems As IEnumerable(Of INavigationsButtonKassaDataItem), Filiallager As IEnumerable(Of IFiliallager), Belegkreise As IEnumerable(Of IKassaBelegkreis), NavigationsButtonID As Long)

            MyBase.New()
            _strText = _strAlleKassen

            'Erzeuge childs nach filiale und belegkreis
            Dim FiliallagerBelegkreisQuery = From f As IFiliallager In Filiallager
                                             From b As IKassaBelegkreis In Belegkreise
                                             Where f.ID.Equals(b.FiliallagerID)
                                             Select f

            'Wenn nur 1 Filiallager im FiliallagerBelegkreis-Query,
            'erzeuge Childs nach Belegkreis
            Dim DistinctFiliallagerQuery As IEnumerable(Of IFiliallager) = FiliallagerBelegkreisQuery.Distinct
            ' The join yields a branch once per register, so Distinct is needed before counting.
            ' With exactly one branch, registers hang directly under the root. With several, a
            ' branch level is inserted, and with none the root has no children.
            If DistinctFiliallagerQuery.Count = 1 Then

                ' Must be set before the register children below are built. Each register's
                ' Initialize reads it through Parent.GetFiliallagerID to match branch-level
                ' entries.
                _TempLngFiliallagerID = DistinctFiliallagerQuery.First.ID

                For Each b As IKassaBelegkreis In Belegkreise

                    Children.Add(New NavigationsButtonKassaItem(KassaDataItems, b, Me, NavigationsButtonID))

                Next

            Else

                For Each f As IFiliallager In DistinctFiliallagerQuery

                    Children.Add(New NavigationsButtonKassaItem(KassaDataItems, f, Belegkreise, Me, NavigationsButtonID))

                Next

            End If

            OnPropertyChanged("Text")

            Initialize(KassaDataItems, NavigationsButtonID)

        End Sub

        Private Sub New(KassaDataItems As IEnumerable(Of INavigationsButtonKassaDataItem), Filiallager As IFiliallager, Belegkreise As IEnumerable(Of IKassaBelegkreis), Parent As INavigationsButtonKassaItem, NavigationsButtonID As Long)

            MyBase.New()

            _objParent = Parent
            _lngFiliallagerID = Filiallager.ID
            ' Example: branch ID 2 gives "alle Kassen Filiale 02 " followed by Bezeichnung. IDs
            ' above 99 keep all their digits.
            _strText = String.Format("{0} {1:00} {2}", _strFiliale, Filiallager.ID, Filiallager.Bezeichnung)

            For Each b As IKassaBelegkreis In Belegkreise.Where(Function(kb) kb.FiliallagerID.Equals(Filiallager.ID))

                Children.Add(New NavigationsButtonKassaItem(KassaDataItems, b, Me, NavigationsButtonID))

            Next

            OnPropertyChanged("Text")

            Initialize(KassaDataItems, NavigationsButtonID)

        End Sub

        Private Sub New(KassaDataItems As IEnumerable(Of INavigationsButtonKassaDataItem), Belegkreis As IKassaBelegkreis, Parent As INavigationsButtonKassaItem, NavigationsButtonID As Long)

            MyBase.New()

            _objParent = Parent
            _lngBelegkreisID = Belegkreis.ID
            ' KassaNummer 7 gives "Kassa 07".
            _strText = String.Format("{0} {1:00}", _strKassa, Belegkreis.KassaNummer)
            _intKassaNummer = Belegkreis.KassaNummer
            OnPropertyChanged("Text")

            Initialize(KassaDataItems, NavigationsButtonID)

        End Sub

        ''' <summary>
        ''' Register nodes take their tick from the data rows, while root and branch nodes derive
        ''' theirs from their children.
        ''' </summary>
        Private Sub Initialize(KassaDataItems As IEnumerable(Of INavigationsButtonKassaDataItem), NavigationsButtonID As Long)

            'Ist ein Belegkreis gesetzt ?
            If BelegkreisID <> 0 Then

                '- gibt es Navigations DB Einträge ?
                If KassaDataItems.Count = 0 Then

                    'Checked auf True, falls NavigationsKassen DB nicht initialisiert ist !!!
                    _booChecked = True

                Else

                    'Query nach vorhandenen NavigationsDBEinträgen nach NavigationsButtonID
                    Dim Date11 As IEnumerable(Of INavigationsButtonKassaDataItem) = KassaDataItems.Where(Function(i) i.NavigationsButtonID.Equals(NavigationsButtonID))

                    'Keine Einträge in NavigationsButtonKassen ? -> Checked auf true !!!
                    If Date11.Count = 0 Then

                        ' Rows exist, but none for this button, so every register starts ticked.
                        _booChecked = True

                    Else

                        'Prüfen in der DB Einträge zu gesetzte Filiale, Belegkreis vorhanden sind
                        'ODER es reicht Navigations DB Einträge auf Filiale vorhanden zu sein
                        If (From Date22 As INavigationsButtonKassaDataItem In Date11 Where Date22.FiliallagerID.Equals(DirectCast(Parent, NavigationsButtonKassaItem).GetFiliallagerID)).Count > 0 Then
                            ' An entry for the parent's branch ticks this register whatever
                            ' register entries exist. The cast needs Parent to be this class,
                            ' which holds for every register node built here.
                            _booChecked = True
                        Else
                            ' Otherwise only an entry for this exact register ticks it.
                            _booChecked = (From Date22 As INavigationsButtonKassaDataItem In Date11 Where Date22.BelegkreisID.Equals(BelegkreisID)).Count > 0
                        End If

                    End If

                End If

                ' Only a property change is raised here, not CheckedChanged. The parent reads this
                ' state through its own CheckMeChecked after all children exist.
                OnPropertyChanged("Checked")


            End If

            ' True for the root and for branch nodes. Register nodes (FiliallagerID 0,
            ' BelegkreisID set) skip this, so they never raise CheckedChanged during construction.
            If FiliallagerID <> 0 Or (FiliallagerID = 0 And BelegkreisID = 0) Then

                ' Children are already initialized here, so the node takes its state from them
                ' once before subscribing. With no children the result is True.
                CheckMeChecked()

                'Geht alle Child-Checked-Changed-Eventhandler durch
                For Each childKassaItem As INavigationsButtonKassaItem In Children
                    AddHandler childKassaItem.CheckedChanged, Sub()
                                                                  CheckMeChecked()
                                                              End Sub 'mich checked, wenn alle childs gesetzt.
                    AddHandler childKassaItem.KassenAuswahlTextChanged, Sub()
                                                                            ' Passes a child's summary change up, so a listener
                                                                            ' on the root hears changes anywhere in the tree.
                                                                            RaiseEvent KassenAuswahlTextChanged(Me, New EventArgs)
                                                                        End Sub
                Next
            End If

        End Sub

        Private Sub CheckMeChecked()


            ' Sets the field directly instead of using the Checked setter, so a derived state is
            ' never pushed back down to the children. Example: 3 children with 2 ticked gives
            ' False, and no children gives True.
            _booChecked = (Children.Count).Equals((From i In Children Where i.Checked).Count)

            OnPropertyChanged("Checked")
            ' Raised even when the value did not change, so every recomputation travels up to the
            ' root.
            RaiseEvent CheckedChanged(Me, New EventArgs)
        End Sub

        #End Region

        #Region "public properties"

        Public ReadOnly Property BelegkreisID As Long Implements INavigationsButtonKassaItem.BelegkreisID
            Get
                Return _lngBelegkreisID
            End Get
        End Property

        Public Property Checked As Boolean Implements INavigationsButtonKassaItem.Checked
            Get
                Return _booChecked
            End Get
            Set(value As Boolean)
                ' While the loop runs, each child's CheckedChanged makes this node recompute
                ' itself from its children, so the field can flip in between. After the last child
                ' it equals value again.
                If SetProperty(_booChecked, value, "Checked") Then
                    ' The loop variable casts each child to the concrete class. Every node in this
                    ' tree is built as a NavigationsButtonKassaItem.
                    For Each _objChild As NavigationsButtonKassaItem In Children
                        _objChild.Checked = value
                    Next
                    RaiseEvent CheckedChanged(Me, New EventArgs)
                    RaiseEvent KassenAuswahlTextChanged(Me, New EventArgs)
                End If
            End Set
        End Property

        Public ReadOnly Property Children As ObservableCollection(Of INavigationsButtonKassaItem) Implements INavigationsButtonKassaItem.Children
            Get
                Return _objChildren
            End Get
        End Property

        Public ReadOnly Property FiliallagerID As Long Implements INavigationsButtonKassaItem.FiliallagerID
            Get
                Return _lngFiliallagerID
            End Get
        End Property

        Public ReadOnly Property Parent As INavigationsButtonKassaItem Implements INavigationsButtonKassaItem.Parent
            Get
                Return _objParent
            End Get
        End Property

        Public ReadOnly Property Text As String Implements INavigationsButtonKassaItem.Text
            Get
                Return _strText
            End Get
        End Property

        Public ReadOnly Property KassenAuswahlText As String Implements INavigationsButtonKassaItem.KassenAuswahlText
            Get
                Return GetKassenAuswahlText()
            End Get
        End Property

        #End Region

        #Region "private functions"

        Friend Function GetFiliallagerID() As Long
            ' Branch nodes answer with their own ID. The root answers with the ID stored for the
            ' single-branch layout, and 0 otherwise.
            If Not FiliallagerID = 0 Then Return FiliallagerID
            Return _TempLngFiliallagerID
        End Function


        Private Function GetKassenAuswahlText() As String

            Dim _sbTempText As New System.Text.StringBuilder(50)

            ' Root node: when ticked, the whole summary is "alle Kassen". Otherwise the children's
            ' summaries are joined with ", ".
            If FiliallagerID = 0 And BelegkreisID = 0 Then

                If Checked Then

                    _sbTempText.Append(_strAlleKassen)
                    Return _sbTempText.ToString

                Else

                    For Each _KassaItem As INavigationsButtonKassaItem In Children
                        If Not String.IsNullOrWhiteSpace(_KassaItem.KassenAuswahlText) Then
                            If Not _sbTempText.ToString = String.Empty Then _sbTempText.Append(", ")
                            _sbTempText.Append(_KassaItem.KassenAuswahlText)
                        End If
                    Next

                End If

            End If

            ' Register node: when ticked it gives its two-digit number, e.g. KassaNummer 5 gives
            ' "05". When unticked it falls through and returns an empty string, which parents
            ' skip.
            If Not BelegkreisID = 0 AndAlso Checked Then

                _sbTempText.Append(String.Format("{0:00}", _intKassaNummer))

                Return _sbTempText.ToString
            End If

            ' Branch node: each ticked register gets the branch as prefix, e.g. branch 2 with
            ' registers 1 and 3 gives "02-01, 02-03". In the single-branch layout the root joins
            ' register numbers without this prefix, e.g. "01, 03".
            If Not FiliallagerID = 0 Then

                For Each _KassaItem As INavigationsButtonKassaItem In Children
                    If Not String.IsNullOrWhiteSpace(_KassaItem.KassenAuswahlText) Then
                        If Not _sbTempText.ToString = String.Empty Then _sbTempText.Append(", ")
                        _sbTempText.Append(String.Format("{0:00}-{1}", FiliallagerID, _KassaItem.KassenAuswahlText))
                    End If
                Next

            End If

            Return _sbTempText.ToString
        End Function

        #End Region

    End Class


    ''' <summary>
    ''' Klasse für OptionsButtons Design Ansicht. Verbindung zu OptionsButtonsDesignView in MIVETIAProjekteWPF.POS.Views,
    ''' OptionsButtonsDesign in MIVETIAProjekteWPF.POS.ViewModels, und Optionsbuttons.sql-Script in MIVETIAProjekteWPF.POS.Scripts
    ''' </summary>
    Public Class OptionsButton
        Inherits ObjectBase
        Implements IOptionsButton

        #Region "private fields"

        ''' <summary>
        ''' Shared by all OptionsButton instances, and read by InitializeAdminMode of every button.
        ''' </summary>
        Private Shared _Warengruppen As IWarengruppenAuswahl

        #End Region

        #Region "public properties"

        Public Shared Property Warengruppen As IWarengruppenAuswahl
            Get
                Return _Warengruppen
            End Get
            Set(value As IWarengruppenAuswahl)
                _Warengruppen = value
            End Set
        End Property

        #End Region

        ''' <summary>
        ''' Subscribes before any item is added, so the first Add already attaches the text handler.
        ''' </summary>
        Public Sub New()

            'Wenn sich Artikelgruppen-Auswahl (bzw. dessen Items) ändern, dann hole GruppenAuswahlText neu,
            'und zeige in NavigationsOptionsView in  der Spalte "Artikelgruppen-Auswahl" immer aktuellsten Wert
            AddHandler GruppenAuswahl.CollectionChanged, AddressOf OnAuswahlCollectionChanged

        End Sub

        #Region "private fields: "

        ''' <summary>
        ''' Hält die Auswahl der Warengruppen.
        ''' </summary>
        Private ReadOnly _objGruppenAuswahl As New ObservableCollection(Of IWarengruppenAuswahlItem)

        ''' <summary>
        ''' Hält Wert für ID.
        ''' </summary>
        Private _lngID As Long = 0

        ''' <summary>
        ''' Hält Wert für PositionIndex.
        ''' </summary>
        Private _intPositionIndex As Integer = 0

        ''' <summary>
        ''' Hält Wert für Preis.
        ''' </summary>
        Private _decPreis As Decimal = 0

        ''' <summary>
        ''' Hält Wert für Text.
        ''' </summary>
        Private _objText As String = String.Empty

        ''' <summary>
        ''' Hält Wert für Type. Neu: Funktionsbuttons (Kasse offen, Kasse schließen)
        ''' </summary>
        Private _objType As FunktionsType = FunktionsType.None

        ''' <summary>
        ''' Hält die Zuordnung in OptionsItemsViewModel zum Erstellen von POSOptionButtonZuordnung.
        ''' </summary>
        ''' <remarks>
        ''' Dieser Wert hält weder TreeModel-ID noch OptionButtons-ID. Dieser wird vom dortigen TreeModel und dortigen OptionButtons gefüllt.
        ''' </remarks>
        Private _objZuordnungen As New List(Of IOptionButtonsZuordnungDataItem)

        #End Region

        #Region "public administration properties"

        ''' <summary>
        ''' Erzeugt die Auswahl der Warengruppen.
        ''' </summary>
        Public Sub InitializeAdminMode() Implements IOptionsButton.InitializeAdminMode
            GruppenAuswahl.Clear()
            ' ID = 0 is a comparison here, so True is passed only while ID is 0. The shared
            ' Warengruppen is read at this point and has to be assigned beforehand.
            _objGruppenAuswahl.Add(New WarengruppenAuswahlItem(Warengruppen, ZuordnungenDataCollection, ID = 0)) 'Es wird nur ein (erster Eintrag) in 
        End Sub

        #End Region

        ''' <summary>
        ''' Die Auswahl der Warengruppen.
        ''' </summary>
        Public ReadOnly Property GruppenAuswahl As ObservableCollection(Of IWarengruppenAuswahlItem) Implements IOptionsButton.GruppenAuswahl
            Get
                Return _objGruppenAuswahl
            End Get
        End Property

        ''' <summary>
        ''' Die eindeutige ID des Warengruppe.
        ''' </summary>
        Public Property ID As Long Implements IOptionsButton.ID
            Get
                Return _lngID
            End Get
            Set(value As Long)
                SetProperty(_lngID, value, "ID")
            End Set
        End Property

        ''' <summary>
        ''' Der PositionIndex (laufende Nummer) des Warengruppe.
        ''' </summary>
        Public Property PositionIndex As Integer Implements IOptionsButton.PositionIndex
            Get
                Return _intPositionIndex
            End Get
            Set(value As Integer)
                SetProperty(_intPositionIndex, value, "PositionIndex")
            End Set
        End Property

        ''' <summary>
        ''' Der Preis des Buttons.
        ''' </summary>
        Public Property Preis As Decimal Implements IOptionsButton.Preis
            Get
                Return _decPreis
            End Get
            Set(value As Decimal)
                SetProperty(_decPreis, value, "Preis")
            End Set
        End Property

        ''' <summary>
        ''' Der Text des Warengruppe.
        ''' </summary>
        <CustomValidation(GetType(OptionsButton), "TextValidation")>
        Public Property Text As String Implements IOptionsButton.Text
            Get
                Return _objText
            End Get
            Set(value As String)
                SetProperty(_objText, value, "Text")
            End Set
        End Property

        ''' <summary>
        ''' Der Type des Warengruppe.
        ''' </summary>
        Public Property Type As FunktionsType Implements IOptionsButton.Type
            Get
                Return _objType
            End Get
            Set(value As FunktionsType)
                SetProperty(_objType, value, "Type")
            End Set
        End Property

        <CustomValidation(GetType(OptionsButton), "GruppenAuswahlValidation")>
        Public ReadOnly Property GruppenAuswahlText As String Implements IOptionsButton.GruppenAuswahlText
            Get
                Return GetGruppenAuswahlText()
            End Get
        End Property

        ''' <summary>
        ''' Die Zuordnung in OptionsItemsViewModel zum Erstellen von POSOptionButtonZuordnung. Neu: Haltet sowohl Warengruppen- als auch Untergruppennummer
        ''' </summary>
        ''' <remarks>
        ''' Dieser Wert hält weder TreeModel-ID noch OptionButtons-ID. Dieser wird vom dortigen TreeModel und Option Buttons gefüllt.
        ''' </remarks>
        Public ReadOnly Property ZuordnungenDataCollection As List(Of IOptionButtonsZuordnungDataItem) Implements IOptionsButton.ZuordnungenDataCollection
            Get
                Return _objZuordnungen
            End Get
        End Property

        ''' <summary>
        ''' Bei Änderung im GruppenAuswahl-Array
        ''' </summary>
        ''' <remarks>
        ''' Bei Addition oder Ersetzung eines Items im GruppenAuswahl-Array,
        ''' füge Eventhandler zum Reagieren auf Text-Änderung im AuswahlItem
        ''' hinzu,
        ''' 
        ''' Bei Entfernung alten Eventhandler zu Text-Änderung vom Item entfernen
        ''' sonst Memory-Leak !!! 
        '''  
        ''' </remarks>
        Private Sub OnAuswahlCollectionChanged(ByVal Sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)

            Select Case e.Action
                Case Specialized.NotifyCollectionChangedAction.Add

                    For Each AuswahlItem In e.NewItems
                        ' Items must be WarengruppenAuswahlItem. Any other
                        ' IWarengruppenAuswahlItem in the collection makes this DirectCast throw
                        ' InvalidCastException.
                        AddHandler DirectCast(AuswahlItem, WarengruppenAuswahlItem).AuswahlTextChanged, AddressOf OnAuswahlTextChanged
                    Next

                Case Specialized.NotifyCollectionChangedAction.Replace

                    For Each AuswahlItem In e.OldItems
                        RemoveHandler DirectCast(AuswahlItem, WarengruppenAuswahlItem).AuswahlTextChanged, AddressOf OnAuswahlTextChanged
                    Next
                    For Each AuswahlItem In e.NewItems
                        AddHandler DirectCast(AuswahlItem, WarengruppenAuswahlItem).AuswahlTextChanged, AddressOf OnAuswahlTextChanged
                    Next

            End Select

        End Sub

        ''' <summary>
        ''' Bei Text-Änderung im AuswahlItem
        ''' </summary>
        ''' <remarks>
        ''' Bei Text-Änderung im AuswahlItem löst CollectionChanged aus, da
        ''' sich laut ObservableCollection auch dann der Inhalt ändert.
        ''' Sonst unschön, da Aufruf von CollectionChanged durch Anwendungscode
        ''' verletzt Datenkapselung. Daher GruppenAuswahlText-Property hier
        ''' explizit updaten !!! 
        ''' </remarks>
        Private Sub OnAuswahlTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' Bindings re-read GruppenAuswahlText, which rebuilds the string from the current
            ' items.
            OnPropertyChanged("GruppenAuswahlText")
        End Sub

        Private Function GetGruppenAuswahlText() As String

            Dim _sbTempText As New System.Text.StringBuilder

            ' Sorting by Nummer makes the text independent of insertion order.
            For Each AuswahlItem In From A In GruppenAuswahl Order By A.Nummer

                If Not String.IsNullOrWhiteSpace(AuswahlItem.AuswahlText) Then

                    If Not _sbTempText.ToString = String.Empty Then _sbTempText.Append(", ")
                    _sbTempText.Append(AuswahlItem.AuswahlText)

                End If

            Next

            ' Only non-blank texts are appended, so the result is either empty or non-blank.
            Return _sbTempText.ToString

        End Function

        ''' <summary>
        ''' CustomValidation needs this public shared signature (value, ValidationContext) returning
        ''' ValidationResult. Renaming the method breaks the attribute on GruppenAuswahlText.
        ''' </summary>
        Public Shared Function GruppenAuswahlValidation(ByVal Value As String, ByVal context As System.ComponentModel.DataAnnotations.ValidationContext) As System.ComponentModel.DataAnnotations.ValidationResult

            Dim _curItem As OptionsButton = DirectCast(context.ObjectInstance, OptionsButton)

            ' IsNullOrEmpty is enough because GetGruppenAuswahlText never returns a
            ' whitespace-only string. An empty selection fails here.
            If String.IsNullOrEmpty(Value) Then
                Return New System.ComponentModel.DataAnnotations.ValidationResult("Artikelgruppen-Auswahl muss vorgenommen werden.")
            End If

            Return System.ComponentModel.DataAnnotations.ValidationResult.Success

        End Function

        Public Shared Function TextValidation(ByVal value As String, ByVal context As System.ComponentModel.DataAnnotations.ValidationContext) As System.ComponentModel.DataAnnotations.ValidationResult

            Dim _curItem As OptionsButton = DirectCast(context.ObjectInstance, OptionsButton)

            ' Whitespace-only text is rejected as well as an empty string or Nothing.
            If String.IsNullOrWhiteSpace(value) Then
                Return New System.ComponentModel.DataAnnotations.ValidationResult("Text muss eingegeben werden.")
            End If

            Return System.ComponentModel.DataAnnotations.ValidationResult.Success

        End Function

    End Class


    ''' <summary>
    ''' Klasse zur Verbindung der OptionButtons und der Untergruppen der Option-Warengruppen. Verbindung zu OptionsButtonZuordnungDataItemsViewSource
    ''' in MIVETIAProjekteWPF.POS.Views (wird als FallbackValue verwendet), und ZuordnungsDB-Table in POSOptionsButtons.edmx
    ''' </summary>
    Public Class OptionButtonsZuordnung
        Inherits ObjectBase
        Implements IOptionButtonsZuordnungDataItem

        #Region "private fields"

        ''' <summary>
        ''' Hält Wert für ArtikelgruppeID
        ''' </summary>
        Private _lngArtikelgruppenID As Long = 0

        ''' <summary>
        ''' Hält Wert für ID
        ''' </summary>
        Private _lngID As Long = 0

        ''' <summary>
        ''' Hält Wert für POSOptionButtonID
        ''' </summary>
        Private _lngPOSOptionButtonID As Long = 0

        ''' <summary>
        ''' Hält Wert für UntergruppenID
        ''' </summary>
        Private _lngUntergruppenID As Long = 0

        #End Region

        #Region "public properties"

        ''' <summary>
        ''' Wird als FallbackValue verwendet. Sonst kein Zugriff im Code hinterlegt.
        ''' </summary>
        Public Property ArtikelgruppenID As Long Implements IOptionButtonsZuordnungDataItem.ArtikelgruppenID
            Get
                Return _lngArtikelgruppenID
            End Get
            Set(value As Long)
                SetProperty(_lngArtikelgruppenID, value, "ArtikelgruppenID")
            End Set
        End Property

        ''' <summary>
        ''' Wird als FallbackValue verwendet. Sonst kein Zugriff im Code hinterlegt.
        ''' </summary>
        Public Property ID As Long Implements IOptionButtonsZuordnungDataItem.ID
            Get
                Return _lngID
            End Get
            Set(value As Long)
                SetProperty(_lngID, value, "ID")
            End Set
        End Property

        ''' <summary>
        ''' Wird als FallbackValue verwendet. Sonst kein Zugriff im Code hinterlegt.
        ''' </summary>
        Public Property POSOptionButtonID As Long Implements IOptionButtonsZuordnungDataItem.POSOptionButtonID
            Get
                Return _lngPOSOptionButtonID
            End Get
            Set(value As Long)
                SetProperty(_lngPOSOptionButtonID, value, "POSOptionButtonID")
            End Set
        End Property

        ''' <summary>
        ''' Wird als FallbackValue verwendet. Sonst kein Zugriff im Code hinterlegt.
        ''' </summary>
        Public Property UntergruppenID As Long Implements IOptionButtonsZuordnungDataItem.UntergruppenID
            Get
                Return _lngUntergruppenID
            End Get
            Set(value As Long)
                SetProperty(_lngUntergruppenID, value, "UntergruppenID")
            End Set
        End Property

        #End Region

    End Class

End Namespace
