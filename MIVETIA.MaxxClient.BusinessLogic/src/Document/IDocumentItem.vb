' Declares the contract for one document row, combining stored fields, special fields and
' read-only display texts. Most members carry a ColumnDisplay attribute with a number, a German
' caption and optional header, cell template or Sonderfunktion flag. The numbers run from 0 to 16
' and then 99. Members without a setter, such as Keywords, Belegart and Belegkreis, can only be
' read through this contract. The ReferenceValue, month and year members declared beside them are
' settable. Id, Folder and the audit fields come from IDocumentItemBase and IListItemBase.
Imports System
Imports MIVETIA.MaxxClient.List
Imports MIVETIA.MaxxClient.Taxonomy

Namespace Document
	Public Interface IDocumentItem

		Inherits IDocumentItemBase

#Region "db-Werte"

		<ColumnDisplay(0, "Dokumentenname", CellTemplate:="DocumentNameCellTemplate")>
		Property Name As String

		<ColumnDisplay(1, "Dokumentendatum", ColumnHeader:="Datum")>
		Property DocumentDate As Date?

		<ColumnDisplay(6, "Notizen", CellTemplate:="MaxxNotizenCellTemplate")>
		Property Comment As String

#End Region

		<ColumnDisplay(2, "Kategorien")>
		ReadOnly Property Keywords As String

#Region "Spezialfelder"

		''' <summary>
		''' Text-Wert
		''' </summary>
		<ColumnDisplay(3, "Status")>
		Property State As String

		''' <summary>
		''' Text-Wert
		''' </summary>
		<ColumnDisplay(4, "Priorität")>
		Property Priority As String

		<ColumnDisplay(5, "Wiedervorlage")>
		Property ReminderDate As Date?

		''' <summary>
		''' Texte-Werte
		''' </summary>
		<ColumnDisplay(7, "maxx RW Belegart", ColumnHeader:="Belegart")>
		ReadOnly Property Belegart As String

		''' <summary>
		''' Text-Wert
		''' </summary>
		Property BelegartReferenceValue As ReferenceValue

		''' <summary>
		''' Text-Wert
		''' </summary>
		<ColumnDisplay(8, "Anzeigen in Belegkreis", ColumnHeader:="Anzeigen in BK")>
		ReadOnly Property Belegkreis As String

		''' <summary>
		''' Text-Wert
		''' </summary>
		Property BelegkreisReferenceValue As ReferenceValue

		<ColumnDisplay(9, "Anzeigen in Monat/Jahr")>
		ReadOnly Property RWAnzeigeInMonatJahr As String

		''' <summary>
		''' Nullable with no ColumnDisplay, so it gets no column metadata of its own; null means no
		''' month is set.
		''' </summary>
		Property RWAnzeigeMonat As Integer?

		Property RWAnzeigeJahr As Integer?

		''' <summary>
		''' The three ReferenceValues columns all set Sonderfunktion to True and each names its own
		''' cell template.
		''' </summary>
		<ColumnDisplay(10, "maxx Kontakte", ColumnHeader:="Kontakte", CellTemplate:="KontaktReferenceValuesCellTemplate", Sonderfunktion:=True)>
		ReadOnly Property KontaktReferenceValues As ReferenceValues

		<ColumnDisplay(11, "maxx Produkte", ColumnHeader:="Produkte", CellTemplate:="ProduktReferenceValuesCellTemplate", Sonderfunktion:=True)>
		ReadOnly Property ProduktReferenceValues As ReferenceValues

		<ColumnDisplay(12, "maxx Belege", ColumnHeader:="Belege", CellTemplate:="BelegReferenceValuesCellTemplate", Sonderfunktion:=True)>
		ReadOnly Property BelegReferenceValues As ReferenceValues

		<ColumnDisplay(13, "Gebucht in Monat/Jahr", ColumnHeader:="Monat/Jahr Geb.")>
		ReadOnly Property BelegeBuchungsMonatJahr As String

		<ColumnDisplay(14, "Belegkreis verknüpfter Belege", ColumnHeader:="BK verkn. Belege")>
		ReadOnly Property BelegeBelegkreis As String

		''' <summary>
		''' Comma-separated string of DisplayNames
		''' </summary>
		<ColumnDisplay(15, "Zuständigkeit", ColumnHeader:="Zuständig")>
		ReadOnly Property AssignedTo As String

		''' <summary>
		''' Uses the longer ColumnDisplay overload, passing False and 300.0 in addition to the
		''' number and caption.
		''' </summary>
		<ColumnDisplay(16, False, "Ausschnitt Volltext", 300.0, CellTemplate:="HitHighlightedSummaryCellTemplate")>
		ReadOnly Property HitHighlightedSummary As String

		''' <summary>
		''' Number 99 stands apart from the 0 to 16 sequence used by the other columns in this
		''' interface.
		''' </summary>
		<ColumnDisplay(99, "Dateigröße", ColumnHeader:="Größe")>
		ReadOnly Property FileSizeDisplay As String

#End Region

		''' <summary>
		''' Nullable Boolean, so it holds three states (True, False, Nothing); it has no
		''' ColumnDisplay.
		''' </summary>
		Property RWErledigt As Boolean?

		Property IsUnread As Boolean?

		''' <summary>
		''' Holds a UserItemBase, so the value can be either a UserItem or a UserGroupItem.
		''' </summary>
		Property AssignedToUserItem() As UserItemBase

	End Interface
End Namespace
