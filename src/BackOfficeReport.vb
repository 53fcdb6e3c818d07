Namespace POSBackOfficeReport

    Public Class BackOfficeReport

        'Reads the texts of one table of a language file in the site's root: <Text TableID="9016" TextID="1" Lang1="..." />.
        'The page passes 1 as the last argument; nothing here depends on it.
        Public Shared Function GetLanguageDataTable(ByVal applicationPath As String, ByVal fileName As String, ByVal tableName As String, ByVal reserved As Integer) As DataTable
            Dim ds As New DataSet
            ds.ReadXml(IO.Path.Combine(applicationPath, fileName))
            Dim view As New DataView(ds.Tables("Text"))
            view.RowFilter = "TableID = '" & tableName & "'"
            Return view.ToTable()
        End Function

        'The text of textID in the language column, or defaultText where the file has none
        Public Shared Function GetLanguageText(ByVal dt As DataTable, ByVal textID As Integer, ByVal columnName As String, ByVal defaultText As String) As String
            If Not dt.Columns.Contains(columnName) Then
                Return defaultText
            End If
            For Each row As DataRow In dt.Select("TextID = '" & textID & "'")
                If Not IsDBNull(row(columnName)) AndAlso row(columnName) <> "" Then
                    Return row(columnName)
                End If
            Next
            Return defaultText
        End Function
    End Class

End Namespace
