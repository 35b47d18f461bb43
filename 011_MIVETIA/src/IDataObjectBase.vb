''' <summary>
''' Contract for a stored data object: an integer ID with an AutoID flag, a Guid, a TimestampGuid
''' inherited from ITimestampGuid, and creation and modification values, each with a change event.
''' The attributes give the four audit properties fixed, non-editable grid columns, second-precision
''' date formats, left alignment for the name columns, and print defaults.
''' </summary>
Public Interface IDataObjectBase
    Inherits IObjectBase, ITimestampGuid

    Property ID As Integer
    ReadOnly Property AutoID As Boolean

    ''' <summary>
    ''' Audit columns use orders 900 to 903 and are not editable. They are disabled in the
    ''' Kontaktliste custom display.
    ''' </summary>
    <ColumnDisplay(900, "Erstelldatum", DateFormat:="dd.MM.yyyy, HH:mm:ss", IsEditable:=False)>
    <CustomColumnDisplay("Kontaktliste", DisableColumn:=True)>
    <PrintDefaultColumn(30, False)>
    Property CreatedDate As Date

    ''' <summary>
    ''' Plain user numbers carry no column or print attributes; only the paired read-only name
    ''' properties are shown as columns.
    ''' </summary>
    Property CreatedBy As Integer

    <ColumnDisplay(901, "Erstellt von", HorizontalAlignment:=ColumnDisplayAttribute.ColumnHorizontalAlignment.Left, HeaderHorizontalAlignment:=ColumnDisplayAttribute.ColumnHorizontalAlignment.Left, IsEditable:=False)>
    <CustomColumnDisplay("Kontaktliste", DisableColumn:=True)>
    <PrintDefaultColumn(18, False)>
    ReadOnly Property CreatedByName As String

    ''' <summary>
    ''' Same date format and print width 30 as CreatedDate, whereas the two name columns print at
    ''' widths 18 and 21.
    ''' </summary>
    <ColumnDisplay(902, "Änderungsdatum", DateFormat:="dd.MM.yyyy, HH:mm:ss", IsEditable:=False)>
    <CustomColumnDisplay("Kontaktliste", DisableColumn:=True)>
    <PrintDefaultColumn(30, False)>
    Property LastModifiedDate As Date

    Property LastModifiedBy As Integer

    <ColumnDisplay(903, "Geändert von", HorizontalAlignment:=ColumnDisplayAttribute.ColumnHorizontalAlignment.Left, HeaderHorizontalAlignment:=ColumnDisplayAttribute.ColumnHorizontalAlignment.Left, IsEditable:=False)>
    <CustomColumnDisplay("Kontaktliste", DisableColumn:=True)>
    <PrintDefaultColumn(21, False)>
    ReadOnly Property LastModifiedByName As String

    ReadOnly Property Guid As System.Guid

    Event IDChanged As EventHandler(Of EventArgs)
    Event CreatedDateChanged As EventHandler(Of EventArgs)
    Event CreatedByChanged As EventHandler(Of EventArgs)
    Event LastModifiedDateChanged As EventHandler(Of EventArgs)
    Event LastModifiedByChanged As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Returns a sequence of further IDataObjectBase objects; RefreshObjectByResult is the matching
    ''' member that takes a Result and returns nothing.
    ''' </summary>
    Function GetAdditionalObjectsForResult() As IEnumerable(Of IDataObjectBase)

    Sub RefreshObjectByResult(Result As Result)
End Interface
