' Describes the document search form. Each filter property carries SuchParameter metadata naming
' an input control, a number, a caption and options. CustomSuchParameter on DocumentDateFrom and
' Kontakt inserts the group headers "Allgemeines" and "Einstellungen". Many attributes refer to
' other members through strings: BisProperty, PropertyNameAlleZutreffend, its visibility name,
' Enabled, and the fifth argument that names a ReadOnlyCollection of choices. The compiler does
' not check these strings, so renaming any referenced member means updating the matching string
' too. Number 2 is missing here because Folder in IDocumentQueryDefinitionBase uses it.
Imports System
Imports System.Collections.ObjectModel
Imports MIVETIA.MaxxClient.List
Imports MIVETIA.MaxxClient.Management
Imports MIVETIA.MaxxClient.Query
Imports MIVETIA.MaxxClient.Taxonomy
Imports MIVETIA.MehrfachZuordnung

Namespace Document.Query
	Public Interface IDocumentQueryDefinition
		Inherits IDocumentQueryDefinitionBase

		<CustomSuchParameter("maxxDokumenteListe", InsertGroupHeader:="Allgemeines")>
		<SuchParameter("DatumInputField", 0, "Dokumentendatum", DisplayNameFilter:="Datum", BisProperty:="DocumentDateTo")>
		Property DocumentDateFrom As Date?

		''' <summary>
		''' Carries no attribute of its own; DocumentDateFrom names it through BisProperty, forming
		''' the upper end of the date range.
		''' </summary>
		Property DocumentDateTo As Date?

		<SuchParameter("DokumentennameInputField", 1, "Dokumentenname")>
		Property FileName As String

		''' <summary>
		''' AllKeywordsMustMatch and AllKeywordsMustMatchOptionIsVisible are tied to this filter
		''' only by the property names written in the attribute.
		''' </summary>
		<SuchParameter("KategorienComboBox", 3, False, "Kategorien", Sonderfunktion:=Sonderfunktion.MehrfachZuordnung, PropertyNameAlleZutreffend:="AllKeywordsMustMatch", PropertyNameAlleZutreffendVisibility:="AllKeywordsMustMatchOptionIsVisible")>
		ReadOnly Property Keywords As IMehrfachZuordnungCollection(Of KeywordItem)

		Property AllKeywordsMustMatch As Boolean

		ReadOnly Property AllKeywordsMustMatchOptionIsVisible As Boolean

		<CustomSuchParameter("maxxDokumenteListe", InsertGroupHeader:="Einstellungen")>
		<SuchParameter("KontaktnameInputField", 4, False, "Kontaktname", DisplayNameFilter:="Kontakt", HyperlinkCommand:="KontaktsucheCommand")>
		Property Kontakt As String

		''' <summary>
		''' Has no attribute and sits next to the Kontakt text, which carries the HyperlinkCommand
		''' "KontaktsucheCommand".
		''' </summary>
		Property KontaktItem As CustomListItem

		<SuchParameter("ProduktnummerInputField", 5, False, "Produktnummer", DisplayNameFilter:="Produkt Nr.", HyperlinkCommand:="ProduktsucheCommand")>
		Property Produkt As String

		Property ProduktItem As CustomListItem

		<SuchParameter("ZustaendigComboBox", 6, False, "Zuständigkeit", DisplayNameFilter:="Zuständig", Sonderfunktion:=Sonderfunktion.MehrfachZuordnung)>
		ReadOnly Property AssignedTo As IMehrfachZuordnungCollection(Of AssignedToChoiceItem)

		<SuchParameter("StatusComboBox", 7, False, "Status", Sonderfunktion:=Sonderfunktion.MehrfachZuordnung)>
		ReadOnly Property State As IMehrfachZuordnungCollection(Of StateChoiceItem)

		<SuchParameter("VolltextInputField", 8, False, "Volltext", Enabled:="ContentIsEnabled")>
		Property Content As String

		''' <summary>
		''' Referenced by name through Enabled on Content.
		''' </summary>
		ReadOnly Property ContentIsEnabled As Boolean

		''' <summary>
		''' A single String value, even though its Sonderfunktion is MehrfachauswahlListe; its
		''' choices are taken from FileExtensions.
		''' </summary>
		<SuchParameter("DateiendungComboBox", 9, False, "Dateiendung", "FileExtensions", Sonderfunktion:=Sonderfunktion.MehrfachauswahlListe)>
		Property FileExtension As String

		ReadOnly Property FileExtensions As ReadOnlyCollection(Of String)

		''' <summary>
		''' ShowDeleteButtonListen is False here, while Belegart, RWErledigt, Belegkreis and
		''' BelegeBelegkreis pass True.
		''' </summary>
		<SuchParameter("PrioritaetComboBox", 10, False, "Priorität", "PriorityChoiceItems", ShowDeleteButtonListen:=False)>
		Property Priority As String

		ReadOnly Property PriorityChoiceItems As ReadOnlyCollection(Of String)

		<SuchParameter("BelegartComboBox", 11, False, "RW Belegart", "BelegartChoiceItems", DisplayNameFilter:="Belegart", ShowDeleteButtonListen:=True)>
		Property Belegart As String

		ReadOnly Property BelegartChoiceItems As ReadOnlyCollection(Of String)

		''' <summary>
		''' A String filter with choices from RWErledigtChoiceItems, whereas the matching member on
		''' IDocumentItem is a Boolean?.
		''' </summary>
		<SuchParameter("RWErledigtComboBox", 12, False, "RW erledigt", "RWErledigtChoiceItems", ShowDeleteButtonListen:=True)>
		Property RWErledigt As String

		ReadOnly Property RWErledigtChoiceItems As ReadOnlyCollection(Of String)

		<SuchParameter("BelegkreisComboBox", 13, False, "Anzeigen in Belegkreis", "BelegkreisChoiceItems", DisplayNameFilter:="Anzeigen in BK", ShowDeleteButtonListen:=True)>
		Property Belegkreis As String

		ReadOnly Property BelegkreisChoiceItems As ReadOnlyCollection(Of String)

		''' <summary>
		''' Month-and-year filters use Sonderfunktion.MonatJahrAuswahl and expose a read-only
		''' QueryParameterMonth rather than a settable value.
		''' </summary>
		<SuchParameter("RWAnzeigeInMonatJahrUserControl", 14, False, "Anzeigen in Monat/Jahr", Sonderfunktion:=Sonderfunktion.MonatJahrAuswahl)>
		ReadOnly Property RWAnzeigeInMonatJahr As QueryParameterMonth

		<SuchParameter("BelegeBelegkreisComboBox", 15, False, "Belegkreis verknüpfter Belege", "BelegeBelegkreisChoiceItems", DisplayNameFilter:="BK verkn. Belege", ShowDeleteButtonListen:=True)>
		Property BelegeBelegkreis As String

		ReadOnly Property BelegeBelegkreisChoiceItems As ReadOnlyCollection(Of String)

		<SuchParameter("BuchungsMonatJahrUserControl", 16, False, "Gebucht in Monat/Jahr", Sonderfunktion:=Sonderfunktion.MonatJahrAuswahl)>
		ReadOnly Property BuchungsMonatJahr As QueryParameterMonth

		''' <summary>
		''' Nullable and carries no attribute, so it is not described as a form field.
		''' </summary>
		Property RWAnzeigeInBuchungsMonat As Integer?

		Property RWAnzeigeInBuchungsJahr As Integer?

		Property BelegItem As CustomListItem

	End Interface
End Namespace
