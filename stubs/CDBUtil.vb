' Stand-in for the POS database helper POSMySQL.POSControl.CDBUtil, which can't be had here:
' only the members that the library calls, done through MySql.Data.
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    Public Class CDBUtil

        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection) As DataTable
            Return List(strSQL, objCnn, Nothing)
        End Function

        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As DataTable
            Dim dtResult As New DataTable
            Using adapter As New MySqlDataAdapter(New MySqlCommand(strSQL, objCnn, objTrans))
                adapter.Fill(dtResult)
            End Using
            Return dtResult
        End Function

        Public Sub sqlExecute(ByVal strSQL As String, ByVal objCnn As MySqlConnection)
            Using cmd As New MySqlCommand(strSQL, objCnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
