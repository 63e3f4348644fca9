Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.POSControl

    ''' <summary>
    ''' The program's database helper: runs SQL on a MySQL-compatible connection.
    ''' </summary>
    Public Class CDBUtil
        ''' <summary>
        ''' Runs strSql on objCnn and returns all its rows with their column names. A closed
        ''' connection is opened for the query and closed again. Errors reach the caller.
        ''' </summary>
        Public Function List(ByVal strSql As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim aTable As New DataTable
            Dim adapter As New MySqlDataAdapter(strSql, objCnn)
            adapter.Fill(aTable)
            Return aTable
        End Function
    End Class

End Namespace
