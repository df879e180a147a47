' The caller's part: exports one shop's daily sales by group for a date range and imports them again.
' Usage: dotnet run --project example -- shopID yyyy-MM-dd yyyy-MM-dd (the end date is exclusive)
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSe_AdditionalManageData

Module Program

    Function Main(ByVal args As String()) As Integer
        Dim connectionString As String = If(Environment.GetEnvironmentVariable("POS_DB_CONNECTION"), "Server=127.0.0.1;Port=3306;Database=posdb;Uid=posuser;Pwd=pospass;SslMode=None")
        Dim dbUtil As New CDBUtil
        Dim dsData As New DataSet
        Dim resultText As String = ""

        Using conn As New MySqlConnection(connectionString)
            conn.Open()
            ' The export pastes the dates into its SQL, so they go as SQL date literals.
            If Not pRoMiSeAdditionalManageData.ExportAdditionalDataToDataSet(dbUtil, conn, 0, CInt(args(0)), CInt(args(0)), "'" & args(1) & "'", "'" & args(2) & "'", dsData, resultText) Then
                Console.WriteLine(resultText)
                Return 1
            End If
            For Each table As DataTable In dsData.Tables
                Console.WriteLine("== " & table.TableName)
                Console.WriteLine(String.Join(vbTab, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                For Each row As DataRow In table.Rows
                    Console.WriteLine(String.Join(vbTab, row.ItemArray))
                Next
            Next

            Dim trans As MySqlTransaction = conn.BeginTransaction()
            Dim imported As Boolean = pRoMiSeAdditionalManageData.ImportAdditionalDataFromDataSet(dbUtil, conn, trans, Now.ToString("yyyy-MM-dd HH:mm:ss"), dsData, resultText)
            If imported Then trans.Commit() Else trans.Rollback()
            Console.WriteLine("Import: " & imported & " " & resultText)
            Console.WriteLine("Tables: " & String.Join(", ", dsData.Tables.Cast(Of DataTable).Select(Function(t) t.TableName)))
            Return If(imported, 0, 1)
        End Using
    End Function

End Module
