' Pairs of query helpers that each run a caller-supplied SELECT through GetData and then give the
' resulting DataTable a fixed table name. The name matters because UpdateData builds its INSERT,
' UPDATE and DELETE statements from DataTable.TableName, so a table loaded here can be edited and
' then saved straight back to the named database table. In every pair the one-argument overload
' passes Nothing as the transaction, and the two-argument overload does the work.
Imports System.Data.SqlClient
Namespace POS.Fakt32.Data
    Partial Public Class DatabaseConnection32

#Region "Data with SelectText"

        ''' <summary>
        ''' Passing Nothing runs the query outside any transaction, which SqlClient only accepts
        ''' while no transaction is pending on this instance's connection.
        ''' </summary>
        Public Function GetDataTablePOSOptionButtons(ByVal CommandText As String) As DataTable
            Return GetDataTablePOSOptionButtons(CommandText, Nothing)
        End Function
        ''' <summary>
        ''' The command text runs exactly as given, and its result columns become the table's
        ''' columns. A later UpdateData therefore needs an ID column and column names that exist in
        ''' the target table.
        ''' </summary>
        Public Function GetDataTablePOSOptionButtons(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim Data As DataTable
            Data = GetData(CommandText, CurrentTransaction)
            ' The name is set after loading, so a query that returns no rows still yields a named
            ' table with its columns, ready for rows added by the caller.
            Data.TableName = "POSOptionButtons"
            Return Data
        End Function

        Public Function GetDataTablePOSOptionButtonsZuordnung(ByVal CommandText As String) As DataTable
            Return GetDataTablePOSOptionButtonsZuordnung(CommandText, Nothing)
        End Function
        Public Function GetDataTablePOSOptionButtonsZuordnung(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim Data As DataTable
            Data = GetData(CommandText, CurrentTransaction)
            Data.TableName = "POSOptionButtonsZuordnung"
            Return Data
        End Function

        Public Function GetDataTablePOSNavButtonsKassen(ByVal CommandText As String) As DataTable
            Return GetDataTablePOSNavButtonsKassen(CommandText, Nothing)
        End Function
        Public Function GetDataTablePOSNavButtonsKassen(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim Data As DataTable
            Data = GetData(CommandText, CurrentTransaction)
            Data.TableName = "POSNavButtonsKassen"
            Return Data
        End Function

        Public Function GetDataTableNavigationsButtons(ByVal CommandText As String) As DataTable
            Return GetDataTableNavigationsButtons(CommandText, Nothing)
        End Function
        Public Function GetDataTableNavigationsButtons(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim Data As DataTable
            Data = GetData(CommandText, CurrentTransaction)
            ' The table name here differs from the method name; UpdateData writes to
            ' POSNavButtons.
            Data.TableName = "POSNavButtons"
            Return Data
        End Function

        Public Function GetDataTableProduktButtons(ByVal CommandText As String) As DataTable
            Return GetDataTableProduktButtons(CommandText, Nothing)
        End Function
        Public Function GetDataTableProduktButtons(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim Data As DataTable
            Data = GetData(CommandText, CurrentTransaction)
            ' The name given, and so the table UpdateData writes to, is POSProduktButtons.
            Data.TableName = "POSProduktButtons"
            Return Data
        End Function

        Public Function GetDataTableFunktionsButtons(ByVal CommandText As String) As DataTable
            Return GetDataTableFunktionsButtons(CommandText, Nothing)
        End Function
        Public Function GetDataTableFunktionsButtons(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim Data As DataTable
            Data = GetData(CommandText, CurrentTransaction)
            ' The method name and the table name differ; saves go to POSUserButtons.
            Data.TableName = "POSUserButtons"
            Return Data
        End Function

        Public Function GetDataTableWarengruppen(ByVal CommandText As String) As DataTable
            Return GetDataTableWarengruppen(CommandText, Nothing)
        End Function
        Public Function GetDataTableWarengruppen(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim Data As DataTable
            Data = GetData(CommandText, CurrentTransaction)
            ' The table name differs from the method name; UpdateData targets
            ' BezeichnungArtikelgruppen.
            Data.TableName = "BezeichnungArtikelgruppen"
            Return Data
        End Function

        Public Function GetDataTableAußendienstDSLöschbar(ByVal CommandText As String) As DataTable
            Return GetDataTableAußendienstDSLöschbar(CommandText, Nothing)
        End Function
        Public Function GetDataTableAußendienstDSLöschbar(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim Data As DataTable
            Data = GetData(CommandText, CurrentTransaction)
            ' The name contains ß and ö and is placed unchanged inside the bracketed identifiers
            ' that UpdateData builds.
            Data.TableName = "AußendienstDSLöschbar"
            Return Data
        End Function

        Public Function GetDataTableAdressen(ByVal CommandText As String) As DataTable
            Return GetDataTableAdressen(CommandText, Nothing)
        End Function
        Public Function GetDataTableAdressen(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim Data As DataTable
            Data = GetData(CommandText, CurrentTransaction)
            Data.TableName = "Adressen"
            Return Data
        End Function

        Public Function GetDataBenutzerdaten(ByVal CommandText As String) As DataTable
            Return GetDataBenutzerdaten(CommandText, Nothing)
        End Function
        ''' <summary>
        ''' This pair is named GetData rather than GetDataTable but works the same way as the
        ''' others.
        ''' </summary>
        Public Function GetDataBenutzerdaten(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim Data As DataTable
            Data = GetData(CommandText, CurrentTransaction)
            Data.TableName = "Benutzerdaten"
            Return Data
        End Function

        Public Function GetDataTableEinstellungenKassaPC(ByVal CommandText As String) As DataTable
            Return GetDataTableEinstellungenKassaPC(CommandText, Nothing)
        End Function
        Public Function GetDataTableEinstellungenKassaPC(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim Data As DataTable
            Data = GetData(CommandText, CurrentTransaction)
            Data.TableName = "EinstellungenKassaPC"
            Return Data
        End Function

#End Region

    End Class

End Namespace
