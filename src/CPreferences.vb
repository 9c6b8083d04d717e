Imports MySql.Data.MySqlClient

Namespace Global.BackOfficeClass.Configuration

    Public Class CPreferences

        ''' <summary>
        ''' Returns the ProgramProperty rows whose PropertyID equals id, binding id as a parameter.
        ''' The table is empty when nothing matches. The tests switch ImportDataToCopyTable on
        ''' PropertyID 1 in this table.
        ''' </summary>
        Function PropertyInfo(ByVal id As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim dtTable As New DataTable
            Dim adapter As New MySqlDataAdapter("SELECT * FROM ProgramProperty WHERE PropertyID = @PropertyID", objCnn)
            adapter.SelectCommand.Parameters.AddWithValue("@PropertyID", id)
            adapter.Fill(dtTable)
            Return dtTable
        End Function

    End Class

End Namespace
