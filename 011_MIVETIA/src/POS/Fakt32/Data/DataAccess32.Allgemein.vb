' Shared helpers for DataAccess32 and a small SQL text builder. CreateFunktionsButtons builds a
' fixed default button set. SetDSVer, SQLSelectDSVer and GeloeschteDSMerken stamp or select the
' DS_Ver and DS_TimeStamp columns, or record deleted rows, depending on the ADM flags in
' IEinstellungenKassa, and offline mode can throw NotImplementedException in each of them. Two
' iterators flatten item trees. SQLStringBuilder writes WHERE before its first condition and the
' chosen operator before later ones, escapes text for LIKE patterns and can wrap a query for
' ROW_NUMBER paging.
Imports MIVETIA.POS.Touch, MIVETIA.POS.Touch.Extensions

Namespace POS.Fakt32.Data
Partial Public NotInheritable Class DataAccess32

#Region " Allgemein "

    ''' <summary>
    ''' Returns up to three groups whose only difference is the last constructor argument: 6 buttons
    ''' with 0 (skipped when OnlyTabletButtons is True), then 3 with 1 and 3 with 2. ButtonIndex
    ''' restarts at 0 in every group, so the result holds 12 buttons, or 6 when tablet-only, and a
    ''' button is identified by its group value together with its index.
    ''' </summary>
    Private Shared Function CreateFunktionsButtons(Konten As IEnumerable(Of IKontoAuswahlItem), OnlyTabletButtons As Boolean) As List(Of IFunktionsButton)
        Dim Ret As New List(Of IFunktionsButton)

        If Not OnlyTabletButtons Then
            'Die ersten 6 Buttons
            For i As Integer = 0 To 5
                Dim Button As New FunktionsButton(FunktionsType.None, String.Empty, String.Empty, True, Konten, 0)
                Button.ButtonIndex = i
                Ret.Add(Button)
            Next
        End If

        'Die danach folgenden 3 Buttons
        For i As Integer = 0 To 2
            Dim Button As New FunktionsButton(FunktionsType.None, String.Empty, String.Empty, True, Konten, 1)
            Button.ButtonIndex = i
            Ret.Add(Button)
        Next

        'Die nochmals danach folgenden 3 Buttons
        For i As Integer = 0 To 2
            Dim Button As New FunktionsButton(FunktionsType.None, String.Empty, String.Empty, True, Konten, 2)
            Button.ButtonIndex = i
            Ret.Add(Button)
        Next

        Return Ret
    End Function

    ''' <summary>
    ''' Changes the row only when ADM is in use and online mode is set. DS_Ver goes through CInt, so
    ''' a DBNull there throws. Rows blanked by DatensatzLeerstellen start at 0 and reach 1 on their
    ''' first stamp.
    ''' </summary>
    Private Shared Sub SetDSVer(Row As DataRow, Einstellungen As IEinstellungenKassa)
        If Einstellungen.ADMInVerwendung Then
            If Einstellungen.ADMOnlineModus Then
                Row("DS_Ver") = CInt(Row("DS_Ver")) + 1
                Row("DS_TimeStamp") = Now
            ElseIf Einstellungen.ADMOfflineModus Then
                Throw New NotImplementedException
            End If
        End If
    End Sub

    Private Shared Function SQLSelectDSVer(Einstellungen As IEinstellungenKassa) As String
        Return SQLSelectDSVer(Einstellungen, String.Empty)
    End Function

    ''' <summary>
    ''' Online mode is tested before offline mode, and ADMInVerwendung is not consulted. For Tabelle
    ''' "A" the result is ", A.DS_Ver, A.DS_TimeStamp ". The leading comma means it must follow an
    ''' existing select column list. With neither mode set it returns an empty string, so callers
    ''' can append it unconditionally.
    ''' </summary>
    Private Shared Function SQLSelectDSVer(Einstellungen As IEinstellungenKassa, Tabelle As String) As String
        Dim Prefix As String = Nothing

        If Not String.IsNullOrEmpty(Tabelle) Then
            Prefix = String.Format("{0}.", Tabelle)
        Else
            Prefix = String.Empty
        End If

        If Einstellungen.ADMOnlineModus Then
            Return String.Format(", {0}DS_Ver, {0}DS_TimeStamp ", Prefix)
        ElseIf Einstellungen.ADMOfflineModus Then
            Throw New NotImplementedException
        Else
            Return String.Empty
        End If
    End Function

    Private Shared Sub GeloeschteDSMerken(DB As DatabaseConnection32, Transaction As IDbTransaction, Einstellungen As IEinstellungenKassa, Tabelle As String, DatensatzID As Long)
        ' An ID of 0 writes nothing.
        If DatensatzID <> 0 Then
            If Einstellungen.ADMOfflineModus Then
                Throw New NotImplementedException
            ElseIf Einstellungen.ADMInVerwendung Then
                Dim DT As DataTable = DB.GetDataTableAußendienstDSLöschbar("", Transaction)
                Dim row As DataRow = DT.NewRow
                ' The row is blanked first so that every column not set below holds a non-null
                ' default. SetDSVer then increments the blanked DS_Ver from 0, and the save uses
                ' the caller's transaction so the record commits or rolls back with the deletion.
                DatensatzLeerstellen(DT, row)
                row("Tabelle") = Tabelle
                row("DatensatzID") = DatensatzID
                SetDSVer(row, Einstellungen)
                DT.Rows.Add(row)
                DB.UpdateData(DT, Transaction, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills each column by type: Guid.Empty, an empty string, the OLE Automation base date from
    ''' FromOADate(0), and 0 for every other type.
    ''' </summary>
    Private Shared Sub DatensatzLeerstellen(DataTable As DataTable, DataRow As DataRow)
        For Each col As DataColumn In DataTable.Columns
            Select Case col.DataType
                Case GetType(Guid)
                    DataRow(col.ColumnName) = Guid.Empty
                Case GetType(String)
                    DataRow(col.ColumnName) = String.Empty
                Case GetType(DateTime)
                    DataRow(col.ColumnName) = DateTime.FromOADate(0)
                Case Else
                    DataRow(col.ColumnName) = 0
            End Select
        Next
    End Sub

#End Region

#Region "Touch"

    ''' <summary>
    ''' Depth-first pre-order, so each item comes before its descendants. Children must not be
    ''' Nothing. Nested iterators re-yield each descendant once per ancestor level.
    ''' </summary>
    Private Shared Iterator Function GetAllNavigationsButtonKassaItems(Items As IEnumerable(Of INavigationsButtonKassaItem)) As IEnumerable(Of INavigationsButtonKassaItem)
        For Each Item As INavigationsButtonKassaItem In Items
            Yield Item
            For Each Child As INavigationsButtonKassaItem In GetAllNavigationsButtonKassaItems(Item.Children)
                Yield Child
            Next
        Next
    End Function

    Private Shared Iterator Function GetAllOptionsButtonZuordnungItems(Items As IEnumerable(Of IWarengruppenAuswahlItem)) As IEnumerable(Of IWarengruppenAuswahlItem)
        For Each Item As IWarengruppenAuswahlItem In Items
            Yield Item
            For Each Child As IWarengruppenAuswahlItem In GetAllOptionsButtonZuordnungItems(Item.Children)
                Yield Child
            Next
        Next
    End Function

#End Region

End Class

''' <summary>
''' Each AppendSearchCondition overload without an operator passes "AND". Plain Append calls do not
''' touch the WHERE flag.
''' </summary>
Public Class SQLStringBuilder

    Private _objSB As Text.StringBuilder
    Private _booWhereVorhanden As Boolean

    Public Sub New()
        _objSB = New Text.StringBuilder(100)
        _booWhereVorhanden = False
    End Sub

    Protected Property WhereVorhanden() As Boolean
        Get
            Return _booWhereVorhanden
        End Get
        Set(ByVal Value As Boolean)
            _booWhereVorhanden = Value
        End Set
    End Property

    Public Sub AppendSearchCondition(ByVal value As String)
        AppendSearchCondition("AND", value)
    End Sub

    ''' <summary>
    ''' The value is appended raw, with no escaping or quoting.
    ''' </summary>
    Public Sub AppendSearchCondition(ByVal [operator] As String, ByVal value As String)
        AddOperator([operator])
        _objSB.Append(value)
    End Sub

    Public Sub AppendSearchCondition(ByVal field As String, ByVal compare As String, ByVal searchvalue As String)
        AppendSearchCondition("AND", field, compare, searchvalue)
    End Sub

    Public Sub AppendSearchCondition(ByVal [operator] As String, ByVal field As String, ByVal compare As String, ByVal searchvalue As String)
        AppendSearchCondition([operator], field, compare, searchvalue, False, False)
    End Sub

    Public Sub AppendSearchCondition(ByVal field As String, ByVal compare As String, ByVal searchvalue As String, ByVal startPlaceholder As Boolean, ByVal endPlaceholder As Boolean)
        AppendSearchCondition("AND", field, compare, searchvalue, startPlaceholder, endPlaceholder)
    End Sub

    Public Sub AppendSearchCondition(ByVal [operator] As String, ByVal field As String, ByVal compare As String, _
            ByVal searchvalue As String, ByVal startPlaceholder As Boolean, ByVal endPlaceholder As Boolean)
        ' The operator precedes the condition as "field compare 'value'", with the value escaped
        ' by GetTextCondition.
        AddOperator([operator])
        _objSB.Append(field + " " + compare + " ")
        _objSB.Append(GetTextCondition(searchvalue, startPlaceholder, endPlaceholder))
    End Sub

    Public Sub AppendSearchCondition(ByVal field As String, ByVal compare As String, ByVal searchvalue As Date)
        AppendSearchCondition("AND", field, compare, searchvalue)
    End Sub

    Public Sub AppendSearchCondition(ByVal [operator] As String, ByVal field As String, ByVal compare As String, ByVal searchvalue As Date)
        AddOperator([operator])

        _objSB.Append(field + " " + compare + " ")
        AddDateCondition(searchvalue)
    End Sub

    ''' <summary>
    ''' Wraps each ', -, _, % and double quote in brackets so LIKE treats them literally. The quote
    ''' becomes [''] so the literal stays closed. For example, "O'Neil_1" with EndPlaceholder gives
    ''' 'O['']Neil[_]1%'. Text must not be Nothing, because Text.Length is read.
    ''' </summary>
    Public Shared Function GetTextCondition(ByVal Text As String, ByVal StartPlaceholder As Boolean, ByVal EndPlaceholder As Boolean, Optional ByVal AddQuotationMarks As Boolean = True) As String
        Dim SB As New Text.StringBuilder(20)
        If AddQuotationMarks Then
            SB.Append("'")
        End If
        If StartPlaceholder Then
            SB.Append("%")
        End If
        For i As Integer = 0 To Text.Length - 1
            Select Case Text.Substring(i, 1)
                Case "'" : SB.Append("['']")
                Case "-" : SB.Append("[-]")
                Case "_" : SB.Append("[_]")
                Case "%" : SB.Append("[%]")
                Case Chr(34) : SB.Append("[" + Chr(34) + "]")
                Case Else : SB.Append(Text.Substring(i, 1))
            End Select
        Next
        If EndPlaceholder Then
            SB.Append("%")
        End If
        If AddQuotationMarks Then
            SB.Append("'")
        End If
        Return SB.ToString
    End Function

    Private Sub AddDateCondition(ByVal Datum As DateTime)
        ' Date parts are not zero-padded, so month 3 and minute 7 appear as "-3-" and ":7:".
        ' Milliseconds are dropped.
        _objSB.Append("CONVERT(DATETIME, '" & Datum.Year & "-" & Datum.Month & "-" & Datum.Day & " " & Datum.Hour & ":" & Datum.Minute & ":" & Datum.Second & "', 102)")
    End Sub

    ''' <summary>
    ''' On the first call the operator is ignored and WHERE is written instead, so the first
    ''' condition never starts with AND or OR.
    ''' </summary>
    Private Sub AddOperator(ByVal [operator] As String)
        If Not _booWhereVorhanden Then
            _objSB.Append("WHERE ")
            _booWhereVorhanden = True
        Else
            _objSB.Append(" " + [operator] + " ")
        End If
    End Sub

    Public Sub Append(ByVal value As String)
        _objSB.Append(value)
    End Sub

    Public Sub AppendLine(ByVal value As String)
        _objSB.AppendLine(value)
    End Sub

    Public Sub AppendLinefeed()
        _objSB.AppendLine(String.Empty)
    End Sub

    Public Sub Clear()
        ' Resetting the flag makes the next condition start a new WHERE clause.
        _objSB.Length = 0
        _booWhereVorhanden = False
    End Sub

    Public Overrides Function ToString() As String
        Return _objSB.ToString()
    End Function

    ''' <summary>
    ''' The flag is copied with the text, so conditions added to the clone continue with an operator
    ''' rather than a second WHERE.
    ''' </summary>
    Public Function ToClone() As SQLStringBuilder
        Dim objNew As New SQLStringBuilder()
        objNew._objSB.Append(ToString())
        objNew._booWhereVorhanden = _booWhereVorhanden

        Return objNew
    End Function

    ''' <summary>
    ''' Uses the first "FROM " found, ignoring case, even inside a subquery. The ROW_NUM column is
    ''' inserted just before the space preceding it. Example: "SELECT a FROM t", OrderBy "a",
    ''' PageSize 10, Skip 20 gives "SELECT TOP 10 temp.* FROM (SELECT a, ROW_NUMBER() OVER (ORDER BY
    ''' a) AS ROW_NUM FROM t) temp WHERE temp.ROW_NUM &gt; 20", which returns rows 21 to 30.
    ''' </summary>
    Public Shared Function ToPagingSQLQuery(ByVal SQLQuery As String, ByVal OrderBy As String, ByVal PageSize As Integer, ByVal Skip As Integer) As String
        Const STR_ORDERBY As String = ", ROW_NUMBER() OVER (ORDER BY {0}) AS ROW_NUM"

        Dim intIndex As Integer = SQLQuery.IndexOf("FROM ", StringComparison.OrdinalIgnoreCase)
        ' Without a FROM, IndexOf returns -1 and Insert throws. The whole query passes through
        ' String.Format, so braces in SQLQuery are read as format items.
        Dim strSQL As String = String.Format(SQLQuery.Insert(intIndex - 1, STR_ORDERBY), OrderBy)

        Return "SELECT TOP " & PageSize & " temp.* FROM (" & strSQL & ") temp WHERE temp.ROW_NUM > " & Skip
    End Function

End Class

End Namespace
