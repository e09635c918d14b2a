Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.POSControl
    Public Class CDBUtil
        ''' <summary>
        ''' Runs a query outside any transaction and returns its rows as a new DataTable.
        ''' </summary>
        Public Function List(ByVal sqlStr As String, ByVal objCnn As MySqlConnection) As DataTable
            Return List(sqlStr, objCnn, Nothing)
        End Function

        Public Function List(ByVal sqlStr As String, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As DataTable
            Dim tb As New DataTable
            ' The command joins objTrans when one is passed, so a read inside a transaction sees
            ' that transaction's own uncommitted rows; command and adapter are disposed after Fill
            ' has copied the rows.
            Using cmd As New MySqlCommand(sqlStr, objCnn, objTrans), adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(tb)
            End Using
            Return tb
        End Function

        Public Sub sqlExecute(ByVal sqlStr As String, ByVal objCnn As MySqlConnection)
            sqlExecute(sqlStr, objCnn, Nothing)
        End Sub

        ''' <summary>
        ''' Runs a statement for its side effects; the affected-row count from ExecuteNonQuery is
        ''' discarded.
        ''' </summary>
        Public Sub sqlExecute(ByVal sqlStr As String, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction)
            Using cmd As New MySqlCommand(sqlStr, objCnn, objTrans)
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
