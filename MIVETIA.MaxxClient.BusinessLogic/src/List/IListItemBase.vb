' Read-only identity and audit fields shared by list items. The audit columns use numbers 900 to
' 903, and both dates use the format dd.MM.yyyy, HH:mm:ss.
Imports System

Namespace List
    Public Interface IListItemBase
		ReadOnly Property Id As Integer

		<ColumnDisplay(900, "Erstelldatum", ColumnHeader:="Erstellt", DateFormat:="dd.MM.yyyy, HH:mm:ss")>
		ReadOnly Property Created As Date?

		<ColumnDisplay(901, "Änderungsdatum", ColumnHeader:="Geändert", DateFormat:="dd.MM.yyyy, HH:mm:ss")>
		ReadOnly Property Modified As Date?

		<ColumnDisplay(902, "Erstellt von")>
		ReadOnly Property CreatedBy As String

		<ColumnDisplay(903, "Geändert von")>
		ReadOnly Property ModifiedBy As String

    End Interface
End Namespace
