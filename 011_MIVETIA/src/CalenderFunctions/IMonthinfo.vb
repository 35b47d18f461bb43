' Read-only month number and name; attributes set column display order, grouping and print column
' defaults.
Namespace CalenderFunctions
    Public Interface IMonthInfo
        <ColumnDisplay(1, False, DisableColumn:=True)> _
        ReadOnly Property Month As Integer

        <ColumnDisplay(2, True, "Monat", IsGroup:=True)> _
        <PrintDefaultColumn(18, "Monat", False)> _
        ReadOnly Property MonthName As String

    End Interface
End NameSpace
