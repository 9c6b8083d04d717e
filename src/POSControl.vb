Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.POSControl

    Public Class CDBUtil

        ''' <summary>
        ''' Runs sql on an already open connection and discards any rows or counts.
        ''' </summary>
        Sub sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection)
            Dim cmd As New MySqlCommand(sql, objCnn)
            cmd.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Fills a new DataTable with whatever columns and rows sql returns, and returns it empty
        ''' when the query yields no rows.
        ''' </summary>
        Function List(ByVal sql As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dtTable As New DataTable
            Dim adapter As New MySqlDataAdapter(sql, objCnn)
            adapter.Fill(dtTable)
            Return dtTable
        End Function

    End Class

    Public Class MyDateTime
    End Class

    Public Class FormatText
    End Class

End Namespace
