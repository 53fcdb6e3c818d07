Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    ''' <summary>
    ''' Opens connections and runs SQL. List reads into a DataTable and ExecuteSQL writes, and both
    ''' build their command through NewCommand.
    ''' </summary>
    Public Class CDBUtil

        'Opens the connection set by DBServer, DBPort, DBName, DBUser and DBPassword in Web.config
        Public Function EstablishConnection() As MySqlConnection
            Dim settings = ConfigurationManager.AppSettings
            Dim builder As New MySqlConnectionStringBuilder
            builder.Server = settings("DBServer")
            ' A DBPort value that is not a number makes CUInt throw before any connection is
            ' tried.
            builder.Port = CUInt(settings("DBPort"))
            builder.Database = settings("DBName")
            builder.UserID = settings("DBUser")
            builder.Password = settings("DBPassword")
            builder.SslMode = MySqlSslMode.Disabled
            Dim cnn As New MySqlConnection(builder.ConnectionString)
            ' The connection is returned already open, and closing it is left to the caller.
            cnn.Open()
            Return cnn
        End Function

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray params() As MySqlParameter) As DataTable
            Dim dt As New DataTable
            ' No transaction is passed here, so reads don't take part in a caller's transaction.
            ' Fill leaves an already open connection open.
            Using adapter As New MySqlDataAdapter(NewCommand(sql, cnn, Nothing, params))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        Public Function ExecuteSQL(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal ParamArray params() As MySqlParameter) As Integer
            ' Returns the number of rows the statement affected.
            Return NewCommand(sql, cnn, trans, params).ExecuteNonQuery()
        End Function

        Private Function NewCommand(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal params() As MySqlParameter) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, cnn, trans)
            ' When no parameters are passed, the ParamArray is an empty array and nothing is
            ' added.
            cmd.Parameters.AddRange(params)
            Return cmd
        End Function
    End Class

    'The page only creates it
    Public Class FormatClass
    End Class

End Namespace
