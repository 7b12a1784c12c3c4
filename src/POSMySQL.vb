Imports System.Configuration
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        ''' <summary>
        ''' Opens a new connection from the "POS" entry in the config file's connection strings; the
        ''' caller owns it and must close it.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("POS").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        ' Runs sql with values as the parameters @p0, @p1, … and returns its rows.
        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim cmd As New MySqlCommand(sql, objCnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim dt As New DataTable
            ' Fill opens a closed connection for the query and closes it again, but leaves an open
            ' one open.
            Call New MySqlDataAdapter(cmd).Fill(dt)
            Return dt
        End Function
    End Class
End Namespace
