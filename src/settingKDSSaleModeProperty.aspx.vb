Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Security
Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront
Imports POSBackOfficeReport
Imports POSMySQL.POSControl
Imports BackOfficeSettingSQL


''' <summary>
''' Code-behind page for editing KDS settings per shop and sale mode. It renders an HTML grid of
''' editable fields for the selected shop, or for every listed shop. On save, it deletes the stored
''' settings of every posted shop and re-inserts one row per grid row inside a single transaction.
''' </summary>
Public Class Preferences_settingKDSSaleModeProperty
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents dvAccessDenied As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblHeader As System.Web.UI.WebControls.Label
    Protected WithEvents cboShopName As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmdSaveData As System.Web.UI.WebControls.Button
    Protected WithEvents dvUpdateText As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents dvDisplaySetting As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdSaveData2 As System.Web.UI.WebControls.Button
    Protected WithEvents mainForm As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents dvErrorMsg As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents showContent As System.Web.UI.HtmlControls.HtmlGenericControl

    'Information for connecting to database
    Dim dbUtil As New CDBUtil
    ''' <summary>
    ''' Placeholder only; Page_Load replaces it with the connection returned by
    ''' dbUtil.EstablishConnection, and Page_Unload closes that connection at the end of every
    ''' request.
    ''' </summary>
    Dim objCnn As New MySqlConnection      'Create Database Connection Object
    Dim staffID As Integer = 1
    Dim dtLangData As DataTable
    ''' <summary>
    ''' Overwritten by SetLanguageDataTable on every request, so this initial value is never used
    ''' for lookups.
    ''' </summary>
    Dim strLangColumnName As String = "Lang2"

    Dim FormatObject As New FormatClass

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' When the combined condition fails, only the access-denied text is set: no connection is
        ' opened, and the combo and grid stay unfilled.
        If (User.Identity.IsAuthenticated <= 0) And Session("KDSSaleModeProperty") Or System.Configuration.ConfigurationManager.AppSettings("ForTestData") = "1" Then
            Try
                'Open Database Connection
                objCnn = dbUtil.EstablishConnection
                'open file to get Language Text
                SetLanguageDataTable()

                ' Only the first GET fills the combo and builds the grid; on postbacks the save
                ' buttons and the combo change handler rebuild the grid themselves.
                If Not Page.IsPostBack Then
                    SetTextInLabel()
                    dvUpdateText.InnerHtml = ""
                    dvErrorMsg.InnerHtml = ""

                    'append data data to combo box
                    LoadShopIntoCombo()
                    DisplayKDSSaleModePropertySetting()
                End If
            Catch ex As Exception
                ' Any failure during loading, including the database connection or the language
                ' file, ends up as the full exception text in the error div.
                dvErrorMsg.InnerHtml = ex.ToString
            End Try

        Else
            dvAccessDenied.InnerText = "Access Denied."
        End If
    End Sub

    ''' <summary>
    ''' Runs on every request, after the event handlers, so the connection opened in Page_Load stays
    ''' available to SaveData and DisplayKDSSaleModePropertySetting.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        'Close Database Connection
        objCnn.Close()

    End Sub

    ''' <summary>
    ''' Loads the language table and picks the column to read. The session language defaults to 1,
    ''' so a new session reads column "lang1".
    ''' </summary>
    Private Sub SetLanguageDataTable()
        Dim strApplicationPath, strLanguageFileName As String
        Dim strTableName As String
        Dim intDefaultLangID As Integer = 9016

        strApplicationPath = Request.PhysicalApplicationPath()
        strLanguageFileName = "Language09.xml"
        ' Implicit Integer-to-String conversion, so the table name passed to the loader is "9016".
        strTableName = intDefaultLangID
        If Session("LangID") Is Nothing Then
            Session("LangID") = 1
        End If
        strLangColumnName = "lang" & Session("LangID").ToString

        ' Every GetLanguageText call on this page reads from this table by a numeric text ID (1 to
        ' 18) and passes an English default alongside.
        dtLangData = BackOfficeReport.GetLanguageDataTable(strApplicationPath, strLanguageFileName, strTableName, 1)
    End Sub

    ''' <summary>
    ''' Fills the shop combo with a leading "All Shop" entry of value "0", followed by one entry per
    ''' shop whose value is its ProductLevelID.
    ''' </summary>
    Private Sub LoadShopIntoCombo()
        Dim dt As DataTable
        Dim li As ListItem
        Dim i As Integer

        dt = POSDBSQLFront.POSUtilSQL.ListAllShop(dbUtil, objCnn, True)

        cboShopName.Items.Clear()
        '------------------------------- Select All Shop ---------------------------------
        li = New ListItem
        ' The value "0" is the marker DisplayKDSSaleModePropertySetting checks for to show every
        ' shop at once.
        li.Text = BackOfficeReport.GetLanguageText(dtLangData, 3, strLangColumnName, "--- All Shop ---")
        li.Value = "0"
        cboShopName.Items.Add(li)

        For i = 0 To dt.Rows.Count - 1
            li = New ListItem
            li.Text = dt.Rows(i)("ProductLevelCode") & " : " & dt.Rows(i)("ProductLevelName")
            li.Value = dt.Rows(i)("ProductLevelID")
            cboShopName.Items.Add(li)
        Next

        ' Preselects the first real shop when one exists; with no shops, the "All Shop" entry
        ' stays selected.
        If cboShopName.Items.Count > 1 Then
            cboShopName.SelectedIndex = 1
        Else
            cboShopName.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole settings grid as one HTML string and places it in dvDisplaySetting. Form
    ''' fields share names across rows, so SaveData can read them back as parallel lists in row
    ''' order.
    ''' </summary>
    Private Sub DisplayKDSSaleModePropertySetting()
        Dim dt, dtPrinter As DataTable
        Dim i, printerSeq As Integer
        Dim strShopID As String
        Dim sb As StringBuilder
        Dim arrValue1(), arrValue2(), arrValue3(), arrValue4() As String
        Dim retHTML As String
        Dim intValue1(), intValue2(), intValue3() As Integer
        Dim oldShopID As Integer

        ' "All Shop" selected: the ID list is built from every item's value, including the "0"
        ' entry itself. For example, items 0, 3, 7 give "0, 3, 7, ", and trimming the last two
        ' characters leaves "0, 3, 7".
        If cboShopName.SelectedValue = 0 Then
            strShopID = ""
            For i = 0 To cboShopName.Items.Count - 1
                strShopID = strShopID & cboShopName.Items(i).Value & ", "
            Next
            If strShopID <> "" Then
                strShopID = Mid(strShopID, 1, Len(strShopID) - 2)
            Else
                strShopID = "-1"
            End If
        Else
            strShopID = cboShopName.SelectedValue
        End If

        ' The printer list is loaded once and reused to build the summary-printer dropdown of
        ' every row.
        dtPrinter = KDSSettingSQL.ListAllPrinter(dbUtil, objCnn)
        dt = KDSSettingSQL.ListKDSSaleModeSetting(dbUtil, objCnn, strShopID)

        sb = New StringBuilder
        ' The grid has ten header columns, which is why each shop heading row below spans colspan
        ' 10.
        retHTML = "<table id=""DisplayTable"" class=""blue"" width=""80%""> "
        sb.Append(retHTML)
        retHTML = "<thead><tr>"
        sb.Append(retHTML)

        retHTML = "#"
        sb.Append("<th align=""center"" width=""5%"">" & retHTML & "</th>")
        retHTML = BackOfficeReport.GetLanguageText(dtLangData, 4, strLangColumnName, "Sale Mode")
        sb.Append("<th align=""center"" width=""20%"" >" & retHTML & "</th>")
        retHTML = BackOfficeReport.GetLanguageText(dtLangData, 5, strLangColumnName, "Warning Time (Min.)")
        sb.Append("<th align=""center"" width=""8%"" >" & retHTML & "</th>")
        retHTML = BackOfficeReport.GetLanguageText(dtLangData, 6, strLangColumnName, "Critical Time (Min.)")
        sb.Append("<th align=""center"" width=""8%"">" & retHTML & "</th>")
        retHTML = BackOfficeReport.GetLanguageText(dtLangData, 7, strLangColumnName, "Time After Finish (Min.)")
        sb.Append("<th align=""center"" width=""8%"">" & retHTML & "</th>")
        retHTML = BackOfficeReport.GetLanguageText(dtLangData, 8, strLangColumnName, "Print To Printer")
        sb.Append("<th align=""center"" >" & retHTML & "</th>")
        retHTML = BackOfficeReport.GetLanguageText(dtLangData, 9, strLangColumnName, "Print Summary To Printer")
        sb.Append("<th align=""center"" >" & retHTML & "</th>")
        retHTML = BackOfficeReport.GetLanguageText(dtLangData, 10, strLangColumnName, "Summary Printer")
        sb.Append("<th align=""center"" >" & retHTML & "</th>")
        retHTML = BackOfficeReport.GetLanguageText(dtLangData, 11, strLangColumnName, "Insert To KDS Transaction")
        sb.Append("<th align=""center"" >" & retHTML & "</th>")
        retHTML = BackOfficeReport.GetLanguageText(dtLangData, 12, strLangColumnName, "KDS Summary Type")
        sb.Append("<th align=""center"" >" & retHTML & "</th>")
        retHTML = "</tr></thead>"
        sb.Append(retHTML)

        ' Rows are grouped by shop. A heading row is emitted whenever ProductLevelID differs from
        ' the previous row, and numbering restarts at 1 for each shop. This yields one heading per
        ' shop only when the query returns rows of the same shop adjacent to each other.
        oldShopID = -1
        For i = 0 To dt.Rows.Count - 1
            If (oldShopID <> dt.Rows(i)("ProductLevelID")) Then
                retHTML = "<tr>"
                sb.Append(retHTML)
                retHTML = Server.HtmlEncode(dt.Rows(i)("ProductLevelCode") & " : " & dt.Rows(i)("ProductLevelName"))
                sb.Append("<td align=""left"" class=""boldText"" colspan=""10"" >" & retHTML & "</td>")
                retHTML = "</tr>"
                sb.Append(retHTML)
                printerSeq = 0
            End If

            oldShopID = dt.Rows(i)("ProductLevelID")

            printerSeq = printerSeq + 1
            retHTML = "<tr><td align=""center"">" & CStr(printerSeq) & "."
            ' Every row posts a hidden value "shopID:saleModeID" under the shared name
            ' hdShopSaleModeID; the id suffix i only keeps element ids unique. SaveData splits
            ' this pair to know which shop and sale mode each posted row belongs to.
            retHTML = retHTML & "<input type=""hidden"" id=""hdShopSaleModeID_" & CStr(i) & """ name=""hdShopSaleModeID"" "
            retHTML = retHTML & " value=""" & dt.Rows(i)("ProductLevelID") & ":" & dt.Rows(i)("SaleModeID") & """ /></td>"
            sb.Append(retHTML)

            retHTML = Server.HtmlEncode(dt.Rows(i)("SaleModeName"))
            sb.Append("<td align=""left"" >" & retHTML & "</td>")

            ' Null database values are replaced in the in-memory row only: 5 minutes warning, 10
            ' critical, 2 after finish. These defaults appear in the form and are saved as real
            ' values on the next save.
            If IsDBNull(dt.Rows(i)("KDSHeaderWarningTime")) Then
                dt.Rows(i)("KDSHeaderWarningTime") = 5
            End If
            retHTML = "<td align=""center""><input type=""text"" id=""txtWarningTime" & CStr(i) & """ name=""txtWarningTime"" "
            retHTML = retHTML & " value=""" & dt.Rows(i)("KDSHeaderWarningTime") & """ style=""width: 50px;text-align:center;"" /></td>"
            sb.Append(retHTML)

            If IsDBNull(dt.Rows(i)("KDSHeaderCriticalTime")) Then
                dt.Rows(i)("KDSHeaderCriticalTime") = 10
            End If
            retHTML = "<td align=""center""><input type=""text"" id=""txtCriticalTime" & CStr(i) & """ name=""txtCriticalTime"" "
            retHTML = retHTML & " value=""" & dt.Rows(i)("KDSHeaderCriticalTime") & """ style=""width: 50px;text-align:center;"" /></td>"
            sb.Append(retHTML)

            If IsDBNull(dt.Rows(i)("DisplayTimeInScreenAfterFinish")) Then
                dt.Rows(i)("DisplayTimeInScreenAfterFinish") = 2
            End If
            retHTML = "<td align=""center""><input type=""text"" id=""txtDisplayTimeAfterFinish" & CStr(i) & """ name=""txtDisplayTimeAfterFinish"" "
            retHTML = retHTML & " value=""" & dt.Rows(i)("DisplayTimeInScreenAfterFinish") & """ style=""width: 50px;text-align:center;"" /></td>"
            sb.Append(retHTML)

            If IsDBNull(dt.Rows(i)("IsPrintToPrinter")) Then
                dt.Rows(i)("IsPrintToPrinter") = 0
            End If
            ' ReDim arrValue1(1) gives two slots (0 and 1); display texts and option values are
            ' parallel arrays, so matching indexes belong together.
            ReDim arrValue1(1)
            ReDim intValue1(1)
            arrValue1(0) = BackOfficeReport.GetLanguageText(dtLangData, 13, strLangColumnName, "No")
            arrValue1(1) = BackOfficeReport.GetLanguageText(dtLangData, 14, strLangColumnName, "Yes")
            intValue1(0) = 0
            intValue1(1) = 1
            retHTML = CreateSelectElementForKDSSetting("cboIsPrintToPrinter", arrValue1, intValue1, dt.Rows(i)("IsPrintToPrinter"))
            sb.Append("<td align=""center"" valign=""top"" >" & retHTML & "</td>")

            If IsDBNull(dt.Rows(i)("IsPrintSummaryToPrinter")) Then
                dt.Rows(i)("IsPrintSummaryToPrinter") = 0
            End If
            ' Three options here: 0 = no, 1 = print when finished, 2 = print when sent to KDS.
            ReDim arrValue2(2)
            ReDim intValue2(2)
            arrValue2(0) = BackOfficeReport.GetLanguageText(dtLangData, 13, strLangColumnName, "No")
            arrValue2(1) = BackOfficeReport.GetLanguageText(dtLangData, 15, strLangColumnName, "Print When Finish Process")
            arrValue2(2) = BackOfficeReport.GetLanguageText(dtLangData, 16, strLangColumnName, "Print When Send To KDS")
            intValue2(0) = 0
            intValue2(1) = 1
            intValue2(2) = 2
            retHTML = CreateSelectElementForKDSSetting("cboIsPrintSummaryToPrinter", arrValue2, intValue2, dt.Rows(i)("IsPrintSummaryToPrinter"))
            sb.Append("<td align=""center"" valign=""top"" >" & retHTML & "</td>")

            If IsDBNull(dt.Rows(i)("SummaryPrinterID")) Then
                ' A null printer becomes -1, which matches the -1 entry that
                ' CreateSelectElementForKDSPrinter keeps in the list, so that option appears
                ' selected.
                dt.Rows(i)("SummaryPrinterID") = "-1"
            End If

            retHTML = CreateSelectElementForKDSPrinter("cboSummaryPrinterID", dtPrinter, dt.Rows(i)("SummaryPrinterID"))
            sb.Append("<td align=""center"" valign=""top"" >" & retHTML & "</td>")

            If IsDBNull(dt.Rows(i)("InsertDataToKDSTransactionAfterPaid")) Then
                dt.Rows(i)("InsertDataToKDSTransactionAfterPaid") = 0
            End If
            ReDim arrValue3(1)
            ReDim intValue3(1)
            arrValue3(0) = BackOfficeReport.GetLanguageText(dtLangData, 13, strLangColumnName, "No")
            arrValue3(1) = BackOfficeReport.GetLanguageText(dtLangData, 14, strLangColumnName, "Yes")
            intValue3(0) = 0
            intValue3(1) = 1
            retHTML = CreateSelectElementForKDSSetting("cboInsertToKDSTransaction", arrValue3, intValue3, dt.Rows(i)("InsertDataToKDSTransactionAfterPaid"))
            sb.Append("<td align=""center"" valign=""top"" >" & retHTML & "</td>")

            If IsDBNull(dt.Rows(i)("KDSSummaryType")) Then
                dt.Rows(i)("KDSSummaryType") = 0
            End If
            ReDim arrValue4(1)
            ' intValue1 is reused for the summary type because its option values are again 0 and
            ' 1; arrValue4 supplies the different display texts.
            ReDim intValue1(1)
            arrValue4(0) = BackOfficeReport.GetLanguageText(dtLangData, 17, strLangColumnName, "Can Not Click")
            arrValue4(1) = BackOfficeReport.GetLanguageText(dtLangData, 18, strLangColumnName, "Can Click")
            intValue1(0) = 0
            intValue1(1) = 1
            retHTML = CreateSelectElementForKDSSetting("cboKDSSummaryType", arrValue4, intValue1, dt.Rows(i)("KDSSummaryType"))
            sb.Append("<td align=""center"" valign=""top"" >" & retHTML & "</td>")


            ' These three settings have no editor on this page. They travel in a hidden
            ' "printForm:orderNo:insertWhenAdd" field so SaveData can re-insert them unchanged
            ' after it deletes the shop's rows. Without this field they would fall back to
            ' SaveData's defaults of 0.
            If IsDBNull(dt.Rows(i)("KDSPrintForm")) Then
                dt.Rows(i)("KDSPrintForm") = 0
            End If
            If IsDBNull(dt.Rows(i)("IsPrintKDSOrderNo")) Then
                dt.Rows(i)("IsPrintKDSOrderNo") = 0
            End If
            If IsDBNull(dt.Rows(i)("InsertKDSWhenAddOrder")) Then
                dt.Rows(i)("InsertKDSWhenAddOrder") = 0
            End If
            retHTML = "<input type=""hidden"" id=""hdKDSSaleModeSetting_" & CStr(i) & """ name=""hdKDSSaleModeSetting"" "
            retHTML = retHTML & " value=""" & dt.Rows(i)("KDSPrintForm") & ":" & dt.Rows(i)("IsPrintKDSOrderNo") & ":" & dt.Rows(i)("InsertKDSWhenAddOrder") & """ />"
            sb.Append(retHTML)

            retHTML = "</tr>"
            sb.Append(retHTML)
        Next

        retHTML = "</table> "
        sb.Append(retHTML)

        dvDisplaySetting.InnerHtml = sb.ToString

    End Sub

    ''' <summary>
    ''' Builds the summary-printer dropdown. Only printers with ID -1 or greater than 0 become
    ''' options, and the option equal to selPrinter is marked selected. If selPrinter matches no
    ''' kept printer, the browser shows the first option, and that value is what gets saved.
    ''' </summary>
    Private Function CreateSelectElementForKDSPrinter(ByVal selectControlName As String, ByVal dtPrinter As DataTable, ByVal selPrinter As Integer) As String
        Dim sb As StringBuilder
        Dim value As Object
        Dim printerName, selString As String
        Dim i As Integer

        sb = New StringBuilder
        sb.Append("<select name='" & selectControlName & "' style=""width: 130px;"">")
        For i = 0 To dtPrinter.Rows.Count - 1
            value = dtPrinter.Rows(i)("PrinterID")
            If value = -1 OrElse value > 0 Then
                ' Printer names are HTML-encoded before going into the option text.
                printerName = Server.HtmlEncode(CStr(dtPrinter.Rows(i)("PrinterName")))

                If selPrinter = dtPrinter.Rows(i)("PrinterID") Then
                    selString = "selected"
                Else
                    selString = ""
                End If
                sb.Append("<option value='" & dtPrinter.Rows(i)("PrinterID") & "' " & selString & " >" & printerName & "</option>")
            End If
        Next

        sb.Append("</select>")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds a dropdown from parallel arrays of display texts and values. The number of options
    ''' comes from strDisplayName, so controlValue needs at least as many entries. Every option
    ''' whose value equals selValue is marked selected.
    ''' </summary>
    Private Function CreateSelectElementForKDSSetting(ByVal selectControlName As String, ByVal strDisplayName() As String, ByVal controlValue() As Integer, ByVal selValue As Integer) As String
        Dim sb As StringBuilder
        Dim selString As String
        Dim i As Integer

        sb = New StringBuilder
        sb.Append("<select name='" & selectControlName & "' >")
        For i = 0 To strDisplayName.Length - 1
            If selValue = controlValue(i) Then
                selString = "selected"
            Else
                selString = ""
            End If
            sb.Append("<option value='" & controlValue(i) & "' " & selString & " >" & strDisplayName(i) & "</option>")
        Next

        sb.Append("</select>")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Both save buttons get the same language text (ID 2).
    ''' </summary>
    Private Sub SetTextInLabel()
        Dim strValue As String
        strValue = BackOfficeReport.GetLanguageText(dtLangData, 1, strLangColumnName, "KDS Sale Mode Setting")
        lblHeader.Text = strValue

        strValue = BackOfficeReport.GetLanguageText(dtLangData, 2, strLangColumnName, "Save")
        cmdSaveData.Text = strValue
        strValue = BackOfficeReport.GetLanguageText(dtLangData, 2, strLangColumnName, "Save")
        cmdSaveData2.Text = strValue
    End Sub

    ''' <summary>
    ''' Reads the posted grid back as parallel lists indexed by row position, then, in one
    ''' serializable transaction, deletes the settings of every posted shop and inserts one row per
    ''' posted grid row in batches. Success shows the server time and re-renders the grid; failure
    ''' rolls back and shows the exception.
    ''' </summary>
    Private Sub SaveData()
        Dim arrIndex As Integer
        Dim objTrans As MySqlTransaction
        Dim dtNow As DateTime
        Dim strShopID As String
        Dim arrShopSaleModeID(), arrData() As String
        Dim arrWarningTime(), arrCriticalTime(), arrDisplayTime(), arrPrinterID(), arrKDSSummaryType() As String
        Dim arrPrintToPrinter(), arrPrintSummaryToPrinter(), arrInsertToKDSTransaction() As String
        Dim shopID(), saleModeID(), isPrintKDSOrderNo() As Integer
        Dim kdsPrintForm(), insertKDSWhenAddOrder() As Integer
        Dim oldTempShopID As Integer
        Dim doProcess As Boolean
        Dim strSQL As StringBuilder
        Dim strValue As String
        Dim countLoop As Integer

        dvUpdateText.InnerText = ""
        dvErrorMsg.InnerHtml = ""

        'Get Value
        If (Request.Form("hdShopSaleModeID") Is Nothing) Then
            strValue = ""
        Else
            strValue = Request.Form("hdShopSaleModeID")
        End If
        ' Request.Form with a repeated name returns the values joined by commas, so splitting on
        ' "," recovers one "shop:saleMode" pair per row, in page order.
        arrData = Split(strValue, ",")
        strShopID = ""
        oldTempShopID = -1
        ReDim shopID(-1)
        ReDim saleModeID(-1)
        For arrIndex = 0 To arrData.Length - 1
            arrShopSaleModeID = Split(arrData(arrIndex), ":")

            ReDim Preserve shopID(arrIndex)
            ' A missing or non-numeric part becomes -1; for example "3:x" yields shop 3 and sale
            ' mode -1.
            shopID(arrIndex) = GetIntValueFromArrayString(arrShopSaleModeID, 0, -1)

            ReDim Preserve saleModeID(arrIndex)
            saleModeID(arrIndex) = GetIntValueFromArrayString(arrShopSaleModeID, 1, -1)

            ' Builds the delete list by comparing each shop with the previous one only.
            ' "3:1,3:2,7:1" gives "3, 7, ", while a shop that reappears later would be listed
            ' again.
            If oldTempShopID <> shopID(arrIndex) Then
                strShopID = strShopID & CStr(shopID(arrIndex)) & ", "
                oldTempShopID = shopID(arrIndex)
            End If
        Next

        If (Request.Form("txtWarningTime") Is Nothing) Then
            arrWarningTime = {""}
        Else
            ' GetValues returns each text box value separately, so a comma typed into a time box
            ' does not shift the later rows.
            arrWarningTime = Request.Form.GetValues("txtWarningTime")
        End If

        If (Request.Form("txtCriticalTime") Is Nothing) Then
            arrCriticalTime = {""}
        Else
            arrCriticalTime = Request.Form.GetValues("txtCriticalTime")
        End If


        If (Request.Form("txtDisplayTimeAfterFinish") Is Nothing) Then
            arrDisplayTime = {""}
        Else
            arrDisplayTime = Request.Form.GetValues("txtDisplayTimeAfterFinish")
        End If

        If (Request.Form("cboIsPrintToPrinter") Is Nothing) Then
            strValue = ""
        Else
            strValue = Request.Form("cboIsPrintToPrinter")
        End If
        ' Dropdown values are numeric option values, so a comma-split stays aligned with the row
        ' order.
        arrPrintToPrinter = Split(strValue, ",")

        If (Request.Form("cboIsPrintSummaryToPrinter") Is Nothing) Then
            strValue = ""
        Else
            strValue = Request.Form("cboIsPrintSummaryToPrinter")
        End If
        arrPrintSummaryToPrinter = Split(strValue, ",")

        If (Request.Form("cboSummaryPrinterID") Is Nothing) Then
            strValue = ""
        Else
            strValue = Request.Form("cboSummaryPrinterID")
        End If
        arrPrinterID = Split(strValue, ",")

        If (Request.Form("cboInsertToKDSTransaction") Is Nothing) Then
            strValue = ""
        Else
            strValue = Request.Form("cboInsertToKDSTransaction")
        End If
        arrInsertToKDSTransaction = Split(strValue, ",")

        If (Request.Form("cboKDSSummaryType") Is Nothing) Then
            strValue = ""
        Else
            strValue = Request.Form("cboKDSSummaryType")
        End If
        arrKDSSummaryType = Split(strValue, ",")

        If (Request.Form("hdKDSSaleModeSetting") Is Nothing) Then
            strValue = ""
        Else
            strValue = Request.Form("hdKDSSaleModeSetting")
        End If
        ' Each hidden entry "a:b:c" is parsed with default 0 for any missing or non-numeric part,
        ' matching the display defaults.
        arrData = Split(strValue, ",")

        ReDim kdsPrintForm(-1)
        ReDim isPrintKDSOrderNo(-1)
        ReDim insertKDSWhenAddOrder(-1)
        For arrIndex = 0 To arrData.Length - 1
            arrShopSaleModeID = Split(arrData(arrIndex), ":")

            ReDim Preserve kdsPrintForm(arrIndex)
            kdsPrintForm(arrIndex) = GetIntValueFromArrayString(arrShopSaleModeID, 0, 0)

            ReDim Preserve isPrintKDSOrderNo(arrIndex)
            isPrintKDSOrderNo(arrIndex) = GetIntValueFromArrayString(arrShopSaleModeID, 1, 0)

            ReDim Preserve insertKDSWhenAddOrder(arrIndex)
            insertKDSWhenAddOrder(arrIndex) = GetIntValueFromArrayString(arrShopSaleModeID, 2, 0)
        Next

        strSQL = New StringBuilder
        ' Delete and inserts share this transaction, so any exception, including an index past the
        ' end of a shorter posted list, rolls back and leaves the previous settings in place.
        objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            If strShopID <> "" Then
                ' Removes the trailing ", " left by the loop; with no shops, "-1" is passed to the
                ' delete.
                strShopID = Mid(strShopID, 1, Len(strShopID) - 2)
            Else
                strShopID = "-1"
            End If
            KDSSettingSQL.DeleteKDSSaleModeSettingFromGroupOfShop(dbUtil, objCnn, objTrans, strShopID)

            countLoop = 0
            ' The loop runs one step past the last row (arrIndex = shopID.Length) to flush the
            ' remaining batch. A batch is flushed once more than 300 rows are pending. For
            ' example, 650 rows are inserted as 301 rows at index 301, 301 at index 602, and the
            ' last 48 at index 650.
            For arrIndex = 0 To shopID.Length
                ' Index 0 never flushes because nothing has been appended yet.
                If arrIndex = 0 Then
                    doProcess = False
                ElseIf arrIndex = shopID.Length Then
                    doProcess = True
                ElseIf countLoop > 300 Then
                    doProcess = True
                Else
                    doProcess = False
                End If

                If doProcess = True Then
                    strValue = strSQL.ToString
                    If strValue <> "" Then
                        ' Each appended value set ends with ", ", so the last two characters are
                        ' cut before the batch insert.
                        strValue = Mid(strValue, 1, Len(strValue) - 2)

                        KDSSettingSQL.InsertKDSSaleModePropertySetting(dbUtil, objCnn, objTrans, strValue)
                    End If

                    strSQL = New StringBuilder
                    countLoop = 0
                End If
                ' The extra final step only flushes; it has no row to read, so it must exit before
                ' indexing the arrays.
                If arrIndex = shopID.Length Then
                    Exit For
                End If

                ' Non-numeric input is replaced by 0 (or -1 for the printer) so the CInt calls
                ' below cannot throw on text such as "abc".
                If Not IsNumeric(arrWarningTime(arrIndex)) Then
                    arrWarningTime(arrIndex) = 0
                End If
                If Not IsNumeric(arrCriticalTime(arrIndex)) Then
                    arrCriticalTime(arrIndex) = 0
                End If
                If Not IsNumeric(arrDisplayTime(arrIndex)) Then
                    arrDisplayTime(arrIndex) = 0
                End If

                If Not IsNumeric(arrPrintToPrinter(arrIndex)) Then
                    arrPrintToPrinter(arrIndex) = 0
                End If
                If Not IsNumeric(arrPrintSummaryToPrinter(arrIndex)) Then
                    arrPrintSummaryToPrinter(arrIndex) = 0
                End If
                If Not IsNumeric(arrPrinterID(arrIndex)) Then
                    arrPrinterID(arrIndex) = "-1"
                Else
                    ' Round-trips through CInt to normalise numeric text, such as "07" into "7",
                    ' before it is passed on as a string.
                    arrPrinterID(arrIndex) = CStr(CInt(arrPrinterID(arrIndex)))
                End If
                If Not IsNumeric(arrInsertToKDSTransaction(arrIndex)) Then
                    arrInsertToKDSTransaction(arrIndex) = 0
                End If
                If Not IsNumeric(arrKDSSummaryType(arrIndex)) Then
                    arrKDSSummaryType(arrIndex) = 0
                End If

                ' Arguments are passed by row index, so the posted lists are assumed to be in the
                ' same row order as the hidden shop/sale mode pairs.
                strSQL.Append(KDSSettingSQL.StringForAddKDSSaleModePropertySetting(saleModeID(arrIndex), shopID(arrIndex), CInt(arrWarningTime(arrIndex)), CInt(arrCriticalTime(arrIndex)), CInt(arrPrintToPrinter(arrIndex)), CInt(arrPrintSummaryToPrinter(arrIndex)), arrPrinterID(arrIndex), _
                CInt(arrInsertToKDSTransaction(arrIndex)), _
                CInt(arrDisplayTime(arrIndex)), CInt(arrKDSSummaryType(arrIndex)), kdsPrintForm(arrIndex), isPrintKDSOrderNo(arrIndex), insertKDSWhenAddOrder(arrIndex)) & ", ")


                ' Counts rows pending in the current batch; reset to 0 after each flush.
                countLoop = countLoop + 1
            Next

            objTrans.Commit()
        Catch ex As Exception
            ' The exception text is shown, and the method exits without re-rendering, so the grid
            ' keeps whatever the page already displays.
            objTrans.Rollback()

            dvErrorMsg.InnerHtml = ex.ToString
            Exit Sub
        End Try

        ' The database server's clock is used for the confirmation, shown in the full date/time
        ' pattern "F".
        dtNow = POSUtilSQL.GetServerCurrentDateTime(dbUtil, objCnn)
        dvUpdateText.InnerHtml = "Updated " & dtNow.ToString("F") & "<hr size=""0"">"

        ' Re-reading from the database makes the grid show the values actually stored, including
        ' the 0 and -1 substitutions made above.
        DisplayKDSSaleModePropertySetting()

    End Sub

    ''' <summary>
    ''' Returns element index as an Integer when it exists and IsNumeric accepts it; otherwise
    ''' returns defaultValue. For example, {"3"} with index 1, or {"3","x"} with index 1, both give
    ''' the default.
    ''' </summary>
    Private Function GetIntValueFromArrayString(ByVal strData() As String, ByVal index As Integer, ByVal defaultValue As Integer) As Integer
        Dim retValue As Integer

        If strData.Length > index Then
            If IsNumeric(strData(index)) Then
                retValue = strData(index)
            Else
                retValue = defaultValue
            End If
        Else
            retValue = defaultValue
        End If

        Return retValue
    End Function

    Protected Sub cmdSaveData_Click(sender As Object, e As EventArgs) Handles cmdSaveData.Click
        SaveData()
    End Sub

    Protected Sub cmdSaveData2_Click(sender As Object, e As EventArgs) Handles cmdSaveData2.Click
        SaveData()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the database for the newly selected shop; edits not yet saved are
    ''' discarded.
    ''' </summary>
    Protected Sub cboShopName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboShopName.SelectedIndexChanged
        DisplayKDSSaleModePropertySetting()
    End Sub

End Class
