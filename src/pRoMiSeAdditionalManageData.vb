' Moves additional daily sale data between the POS MySQL database and ADO.NET DataSets. The export
' path fills a caller's DataSet through ExportAdditionalDataSQL. The two import paths read a
' product level and a sale date range from an incoming DataSet before acting. Both import paths
' first rename tables prefixed with Melvilor to their generic names, then read the first rows, and
' finally restore the prefixed names, so the caller gets back the table names it sent. Every
' method reports through a Boolean result plus resultText, which is cleared to an empty string on
' success.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Public Class pRoMiSeAdditionalManageData

    ''' <summary>
    ''' Only fromShopID and the two date strings reach the query call; its rows are added to
    ''' dsDataSet by reference.
    ''' </summary>
    Public Shared Function ExportAdditionalDataToDataSet(ByVal transDBUtil As CDBUtil, ByVal transConn As MySqlConnection _
                                                         , ByVal dataTypeID As Integer _
                                                         , ByVal fromShopID As Integer, ByVal toShopID As Integer _
                                                         , ByVal dateFrom As String, ByVal dateTo As String _
                                                         , ByRef dsDataSet As DataSet, ByRef resultText As String) As Boolean


        ' Any exception from the query is caught here and turned into a False result, so callers
        ' must check the return value rather than expect an exception.
        Try
            ExportAdditionalDataSQL.MelvilorSaleByGroup(transDBUtil, transConn _
                                                     , fromShopID _
                                                     , dateFrom, dateTo _
                                                     , dsDataSet)
        Catch ex As Exception
            ' ex.ToString keeps the exception type and stack trace, not just the message, so
            ' resultText can be long.
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' Follows the same rename, read and restore sequence as the public import, and additionally
    ''' resolves a SQL Server name and database from the daily sale settings.
    ''' </summary>
    Private Shared Function ImportAdditionalDataFromDataSetSQLServer(ByVal transDBUtil As CDBUtil, ByVal transConn As MySqlConnection, ByVal dbTrans As MySqlTransaction _
                                           , ByVal dsUpdate As DataSet, ByRef resultText As String) As Boolean


        Dim transProductLevelID As Integer
        Dim transProductLevelCode As String
        Dim transStartDate, transEndDate As Date
        Dim tblSetting As DataTable
        Dim sqlServerName, sqlServerDatabase As String
        Dim renameMelvilorProductLevelTable, renameMelvilorDataOutputTable As String

        ' A table is renamed only when the generic name is still free. For example, a DataSet
        ' holding MelvilorProductLevel but no ProductLevel gets the table renamed to ProductLevel,
        ' and the flag remembers the old name for the restore step. If both tables exist, neither
        ' is touched and the flag stays empty.
        If dsUpdate.Tables.Contains("MelvilorProductLevel") And Not dsUpdate.Tables.Contains("ProductLevel") Then
            dsUpdate.Tables("MelvilorProductLevel").TableName = "ProductLevel"
            renameMelvilorProductLevelTable = "MelvilorProductLevel"
        Else
            renameMelvilorProductLevelTable = ""
        End If

        If dsUpdate.Tables.Contains("MelvilorDataOutput") And Not dsUpdate.Tables.Contains("DataOutput") Then
            dsUpdate.Tables("MelvilorDataOutput").TableName = "DataOutput"
            renameMelvilorDataOutputTable = "MelvilorDataOutput"
        Else
            renameMelvilorDataOutputTable = ""
        End If

        If dsUpdate.Tables.Contains("ProductLevel") AndAlso dsUpdate.Tables("ProductLevel").Rows.Count <> 0 Then
            ' Only the first row is read; an empty table counts as no table.
            transProductLevelID = dsUpdate.Tables("ProductLevel").Rows(0)("ProductLevelID")
            transProductLevelCode = dsUpdate.Tables("ProductLevel").Rows(0)("ProductLevelCode")
        Else
            transProductLevelID = 0
            transProductLevelCode = ""
        End If

        ' When this table is present it must hold at least one row, because Rows(0) is read
        ' without a row count check. When it is absent, both dates become Nothing, which is
        ' Date.MinValue for a Date.
        If dsUpdate.Tables.Contains("ExportDailySaleDetail") Then
            transStartDate = dsUpdate.Tables("ExportDailySaleDetail").Rows(0)("StartSaleDate")
            transEndDate = dsUpdate.Tables("ExportDailySaleDetail").Rows(0)("EndSaleDate")
        Else
            transStartDate = Nothing
            transEndDate = Nothing
        End If

        '-------------- Setting Server ------------
        tblSetting = ExportAdditionalDataSQL.GetDailySaleSetting(transDBUtil, transConn, dbTrans)
        ' An empty settings table and blank setting values both lead to the fixed defaults below.
        If tblSetting.Rows.Count = 0 Then
            sqlServerDatabase = ""
            sqlServerName = ""
        Else
            sqlServerName = tblSetting.Rows(0)("SQLServerIPAddress")
            sqlServerDatabase = tblSetting.Rows(0)("SQLServerDatabaseName")
        End If

        ' Blank names are replaced independently, so a configured server can still be paired with
        ' the default database, and the other way round.
        If sqlServerName = "" Then
            sqlServerName = "192.168.100.36"
        End If
        If sqlServerDatabase = "" Then
            sqlServerDatabase = "websale"
        End If

        '--------------------------------------------------------------
        '-------------- Rename Melvilor ProductLevel Table --------------
        If renameMelvilorProductLevelTable <> "" Then
            ' Restoring only when the flag is non-empty leaves tables that already arrived under
            ' generic names unchanged.
            dsUpdate.Tables("ProductLevel").TableName = renameMelvilorProductLevelTable
        End If

        '-------------- Rename Melvilor DataOutput Table --------------
        If renameMelvilorDataOutputTable <> "" Then
            dsUpdate.Tables("DataOutput").TableName = renameMelvilorDataOutputTable
        End If

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Imports online sales for the product level and date range found in dsUpdate. Tables named
    ''' MelvilorProductLevel and MelvilorDataOutput are handled under their generic names during the
    ''' import.
    ''' </summary>
    Public Shared Function ImportAdditionalDataFromDataSet(ByVal transDBUtil As CDBUtil, ByVal transConn As MySqlConnection, ByVal dbTrans As MySqlTransaction, ByVal updateDate As String _
                                          , ByRef dsUpdate As DataSet, ByRef resultText As String) As Boolean


        Dim transProductLevelID As Integer
        Dim transProductLevelCode As String
        Dim transStartDate, transEndDate As Date
        Dim renameMelvilorProductLevelTable, renameMelvilorDataOutputTable As String
        Dim imported As Boolean

        ' The rename must happen before the ProductLevel lookup below, so that a Melvilor-only
        ' DataSet still supplies its product level ID and code.
        If dsUpdate.Tables.Contains("MelvilorProductLevel") And Not dsUpdate.Tables.Contains("ProductLevel") Then
            dsUpdate.Tables("MelvilorProductLevel").TableName = "ProductLevel"
            renameMelvilorProductLevelTable = "MelvilorProductLevel"
        Else
            renameMelvilorProductLevelTable = ""
        End If

        If dsUpdate.Tables.Contains("MelvilorDataOutput") And Not dsUpdate.Tables.Contains("DataOutput") Then
            dsUpdate.Tables("MelvilorDataOutput").TableName = "DataOutput"
            renameMelvilorDataOutputTable = "MelvilorDataOutput"
        Else
            renameMelvilorDataOutputTable = ""
        End If

        ' With no usable ProductLevel table, ID 0 and an empty code are passed on to the web sale
        ' import.
        If dsUpdate.Tables.Contains("ProductLevel") AndAlso dsUpdate.Tables("ProductLevel").Rows.Count <> 0 Then
            transProductLevelID = dsUpdate.Tables("ProductLevel").Rows(0)("ProductLevelID")
            transProductLevelCode = dsUpdate.Tables("ProductLevel").Rows(0)("ProductLevelCode")
        Else
            transProductLevelID = 0
            transProductLevelCode = ""
        End If

        ' Same precondition as in the SQL Server variant: if this table exists, it needs a first
        ' row.
        If dsUpdate.Tables.Contains("ExportDailySaleDetail") Then
            transStartDate = dsUpdate.Tables("ExportDailySaleDetail").Rows(0)("StartSaleDate")
            transEndDate = dsUpdate.Tables("ExportDailySaleDetail").Rows(0)("EndSaleDate")
        Else
            transStartDate = Nothing
            transEndDate = Nothing
        End If

        '---------------- Prepare Data ----------------
        imported = MelvilorImportWebSale.POSMelvilorImportWebSale.ImportMelvilorWebSaleDataFromWebService(transDBUtil, transConn, dbTrans _
                                                                                                , transProductLevelID, transProductLevelCode _
                                                                                                , transStartDate, transEndDate _
                                                                                                , updateDate _
                                                                                                , dsUpdate, resultText)

        '--------------------------------------------------------------
        '-------------- Rename Melvilor ProductLevel Table --------------
        If renameMelvilorProductLevelTable <> "" Then
            ' The import call receives dsUpdate while the generic names are in place, so any
            ' tables it looks up or adds under ProductLevel or DataOutput are the ones renamed
            ' back here.
            dsUpdate.Tables("ProductLevel").TableName = renameMelvilorProductLevelTable
        End If

        '-------------- Rename Melvilor DataOutput Table --------------
        If renameMelvilorDataOutputTable <> "" Then
            dsUpdate.Tables("DataOutput").TableName = renameMelvilorDataOutputTable
        End If

        ' The names are restored above whether or not the import succeeded.
        If Not imported Then
            ' The failure message from the import is kept and prefixed, unlike the success path,
            ' which clears resultText.
            resultText = "Import Daily Sale Failed. :" & resultText
            Return False
        End If

        resultText = ""
        Return True
    End Function

End Class
