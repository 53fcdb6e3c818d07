Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSDBSQLFront

    Public Class POSUtilSQL

        'The page passes True; the shops are listed the same either way
        Public Shared Function ListAllShop(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal reserved As Boolean) As DataTable
            ' Every productlevel row is listed, ordered by ID.
            Return dbUtil.List("SELECT ProductLevelID, ProductLevelCode, ProductLevelName FROM productlevel ORDER BY ProductLevelID", cnn)
        End Function

        Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection) As DateTime
            ' The time is read from the database clock, not the web server's. The first cell of
            ' the single row is converted to DateTime.
            Return dbUtil.List("SELECT NOW()", cnn).Rows(0)(0)
        End Function
    End Class

End Namespace
