''' <summary>
''' Contract for data objects with an integer ID, an AutoID flag, creation and modification dates,
''' user IDs with display names, and a Guid. Each settable property declared here has a matching
''' Changed event. Results are exchanged through GetAdditionalObjectsForResult and
''' RefreshObjectByResult.
''' </summary>
Public Interface IDataObjectBase
    Inherits IObjectBase, ITimestampGuid

    Property ID As Integer
    ReadOnly Property AutoID As Boolean

    ''' <summary>
    ''' The four audit columns take first ColumnDisplay arguments 900 to 903 and are all marked
    ''' IsEditable False. The two dates share one date-and-time format.
    ''' </summary>
    <ColumnDisplay(900, "Erstelldatum", DateFormat:="dd.MM.yyyy, HH:mm:ss", IsEditable:=False),
    PrintDefaultColumn(32, False)>
    Property CreatedDate As Date
    Property CreatedBy As Integer
    <ColumnDisplay(901, "Erstellt von", HorizontalAlignment:=ColumnDisplayAttribute.ColumnHorizontalAlignment.Left, HeaderHorizontalAlignment:=ColumnDisplayAttribute.ColumnHorizontalAlignment.Left, IsEditable:=False),
    PrintDefaultColumn(18, False)>
    ReadOnly Property CreatedByName As String
    <ColumnDisplay(902, "Änderungsdatum", DateFormat:="dd.MM.yyyy, HH:mm:ss", IsEditable:=False),
    PrintDefaultColumn(32, False)>
    Property LastModifiedDate As Date
    Property LastModifiedBy As Integer
    <ColumnDisplay(903, "Geändert von", HorizontalAlignment:=ColumnDisplayAttribute.ColumnHorizontalAlignment.Left, HeaderHorizontalAlignment:=ColumnDisplayAttribute.ColumnHorizontalAlignment.Left, IsEditable:=False),
    PrintDefaultColumn(21, False)>
    ReadOnly Property LastModifiedByName As String
    ReadOnly Property Guid As System.Guid

    Event IDChanged As EventHandler(Of EventArgs)
    Event CreatedDateChanged As EventHandler(Of EventArgs)
    Event CreatedByChanged As EventHandler(Of EventArgs)
    Event LastModifiedDateChanged As EventHandler(Of EventArgs)
    Event LastModifiedByChanged As EventHandler(Of EventArgs)

    Function GetAdditionalObjectsForResult() As IEnumerable(Of IDataObjectBase)

    Sub RefreshObjectByResult(Result As Result)
End Interface
