' Stand-in for the web-sale import MelvilorImportWebSale.POSMelvilorImportWebSale, which can't be had
' here: it stores the DataOutput table of the data set in MelvilorWebSaleData (websale.sql), one row a cell.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace MelvilorImportWebSale

    Public Class POSMelvilorImportWebSale

        Public Shared Function ImportMelvilorWebSaleDataFromWebService(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction _
                                                                     , ByVal productLevelID As Integer, ByVal productLevelCode As String _
                                                                     , ByVal startDate As Date, ByVal endDate As Date _
                                                                     , ByVal updateDate As String _
                                                                     , ByRef dsUpdate As DataSet, ByRef resultText As String) As Boolean
            Try
                Dim dtOutput As DataTable = dsUpdate.Tables("DataOutput")
                Dim cmd As New MySqlCommand("DELETE FROM MelvilorWebSaleData WHERE ProductLevelID = @id AND SaleDate BETWEEN @start AND @end", objCnn, objTrans)
                cmd.Parameters.AddWithValue("@id", productLevelID)
                cmd.Parameters.AddWithValue("@start", startDate.Date)
                cmd.Parameters.AddWithValue("@end", endDate.Date)
                cmd.ExecuteNonQuery()

                cmd = New MySqlCommand("INSERT INTO MelvilorWebSaleData(ProductLevelID, SaleDate, ColumnName, ColumnValue, UpdateDate) VALUES (@id, @date, @name, @value, @update)", objCnn, objTrans)
                For Each row As DataRow In dtOutput.Rows
                    For Each col As DataColumn In dtOutput.Columns
                        If col.ColumnName <> "SaleDate" Then
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@id", productLevelID)
                            cmd.Parameters.AddWithValue("@date", row("SaleDate"))
                            cmd.Parameters.AddWithValue("@name", col.ColumnName)
                            cmd.Parameters.AddWithValue("@value", row(col))
                            cmd.Parameters.AddWithValue("@update", updateDate)
                            cmd.ExecuteNonQuery()
                        End If
                    Next
                Next
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try

            resultText = ""
            Return True
        End Function

    End Class

End Namespace
