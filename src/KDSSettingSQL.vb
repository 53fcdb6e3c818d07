Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace BackOfficeSettingSQL

    ''' <summary>
    ''' Shared queries and statements for the KDS sale-mode settings, in which a shop is a
    ''' productlevel row; each call takes a CDBUtil and an open connection, and the delete and
    ''' insert take a transaction so both can run inside it.
    ''' </summary>
    Public Class KDSSettingSQL

        'PrinterID -1 stands for no printer
        Public Shared Function ListAllPrinter(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection) As DataTable
            ' The ORDER BY applies to the whole UNION, so the -1 row sorts ahead of any printer
            ' whose ID is 0 or more.
            Return dbUtil.List("SELECT -1 AS PrinterID, '-' AS PrinterName UNION ALL " &
                "SELECT PrinterID, PrinterName FROM printers ORDER BY PrinterID", cnn)
        End Function

        'shopIDs is a list such as "0, 1, 2": a row for every shop in it and every sale mode, with the shop's saved setting or NULL
        Public Shared Function ListKDSSaleModeSetting(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal shopIDs As String) As DataTable
            ' CROSS JOIN pairs each listed shop with every sale mode, and the LEFT JOIN keeps the
            ' pairs with no saved row, whose k columns come back NULL. REPLACE strips the spaces
            ' so FIND_IN_SET gets a plain comma list: "1, 2" becomes "1,2", and shops 1 and 2 with
            ' three sale modes give six rows.
            Return dbUtil.List("SELECT p.ProductLevelID, p.ProductLevelCode, p.ProductLevelName, m.SaleModeID, m.SaleModeName, " &
                "k.KDSHeaderWarningTime, k.KDSHeaderCriticalTime, k.DisplayTimeInScreenAfterFinish, k.IsPrintToPrinter, " &
                "k.IsPrintSummaryToPrinter, k.SummaryPrinterID, k.InsertDataToKDSTransactionAfterPaid, k.KDSSummaryType, " &
                "k.KDSPrintForm, k.IsPrintKDSOrderNo, k.InsertKDSWhenAddOrder " &
                "FROM productlevel p CROSS JOIN salemode m " &
                "LEFT JOIN kdssalemodesetting k ON k.ProductLevelID = p.ProductLevelID AND k.SaleModeID = m.SaleModeID " &
                "WHERE FIND_IN_SET(p.ProductLevelID, REPLACE(@ShopIDs, ' ', '')) > 0 ORDER BY p.ProductLevelID, m.SaleModeID",
                cnn, New MySqlParameter("@ShopIDs", shopIDs))
        End Function

        ''' <summary>
        ''' Removes every saved sale-mode row of the listed shops, matching them the same way the
        ''' list query does.
        ''' </summary>
        Public Shared Sub DeleteKDSSaleModeSettingFromGroupOfShop(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal shopIDs As String)
            dbUtil.ExecuteSQL("DELETE FROM kdssalemodesetting WHERE FIND_IN_SET(ProductLevelID, REPLACE(@ShopIDs, ' ', '')) > 0", cnn, trans, New MySqlParameter("@ShopIDs", shopIDs))
        End Sub

        'One row of the INSERT's value list; the page joins the rows with ", "
        Public Shared Function StringForAddKDSSaleModePropertySetting(ByVal saleModeID As Integer, ByVal shopID As Integer, ByVal warningTime As Integer,
                ByVal criticalTime As Integer, ByVal printToPrinter As Integer, ByVal printSummaryToPrinter As Integer, ByVal summaryPrinterID As String,
                ByVal insertToKDSTransaction As Integer, ByVal displayTimeAfterFinish As Integer, ByVal kdsSummaryType As Integer,
                ByVal kdsPrintForm As Integer, ByVal isPrintKDSOrderNo As Integer, ByVal insertKDSWhenAddOrder As Integer) As String
            ' The values go in the column order of the INSERT below, with shopID landing in
            ' ProductLevelID. The parameters are all integers and CInt turns the posted printer
            ' text into one, so only numbers reach the SQL. For example, 1, 2, 5, 10, 0, 0, "-1",
            ' 0, 2, 0, 0, 0, 0 gives "(1, 2, 5, 10, 0, 0, -1, 0, 2, 0, 0, 0, 0)".
            Return "(" & String.Join(", ", saleModeID, shopID, warningTime, criticalTime, printToPrinter, printSummaryToPrinter, CInt(summaryPrinterID),
                insertToKDSTransaction, displayTimeAfterFinish, kdsSummaryType, kdsPrintForm, isPrintKDSOrderNo, insertKDSWhenAddOrder) & ")"
        End Function

        Public Shared Sub InsertKDSSaleModePropertySetting(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal rows As String)
            ' rows is pasted after VALUES as it stands. An empty string leaves nothing after
            ' VALUES, and MySQL rejects the statement.
            dbUtil.ExecuteSQL("INSERT INTO kdssalemodesetting (SaleModeID, ProductLevelID, KDSHeaderWarningTime, KDSHeaderCriticalTime, " &
                "IsPrintToPrinter, IsPrintSummaryToPrinter, SummaryPrinterID, InsertDataToKDSTransactionAfterPaid, DisplayTimeInScreenAfterFinish, " &
                "KDSSummaryType, KDSPrintForm, IsPrintKDSOrderNo, InsertKDSWhenAddOrder) VALUES " & rows, cnn, trans)
        End Sub
    End Class

End Namespace
