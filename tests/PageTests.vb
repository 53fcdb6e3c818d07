'Uses the page over HTTP as a browser does, against the site that start.sh serves (WEB_PORT, 8080 by default)
Public Class PageTests

    ''' <summary>
    ''' WEB_PORT overrides the port whenever it is set.
    ''' </summary>
    Private Shared ReadOnly Url As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("WEB_PORT"), "8080") & "/settingKDSSaleModeProperty.aspx"

    'One browser: its session cookie, the page it shows and that page's form fields in document order
    Private Class Browser
        ''' <summary>
        ''' The cookie container keeps the session cookie between requests, so each Browser acts as
        ''' one session.
        ''' </summary>
        Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.Timeout = TimeSpan.FromSeconds(20)}
        Public Html As String
        Public Fields As New List(Of KeyValuePair(Of String, String))

        Public Sub Open()
            ' .Result blocks until the response arrives, and a failed request surfaces as an
            ' AggregateException.
            Show(client.GetStringAsync(Url).Result)
        End Sub

        'Opens the page until it shows text, or not: after a change of Web.config the site restarts in its own time,
        'and a request that comes while it unloads gets no answer
        Public Sub OpenUntil(ByVal text As String, ByVal shown As Boolean)
            ' Up to 30 tries, one second apart. If the text never reaches the wanted state, the
            ' method just returns and the caller's assert reports it.
            For i = 1 To 30
                Threading.Thread.Sleep(1000)
                Try
                    Open()
                    If Html.Contains(text) = shown Then Exit Sub
                Catch ex As AggregateException
                End Try
            Next
        End Sub

        'Posts the form back as a click on button, or as a change of the shop with button Nothing
        Public Sub Post(ByVal button As String)
            ' A browser sends only the button it clicked, so both save buttons are dropped before
            ' one is added back.
            Dim form = Fields.Where(Function(f) f.Key <> "cmdSaveData" AndAlso f.Key <> "cmdSaveData2").ToList()
            If button Is Nothing Then
                ' The old event target is removed first so the form carries only one
                ' __EVENTTARGET, naming the shop list as an auto-postback does.
                form.RemoveAll(Function(f) f.Key = "__EVENTTARGET")
                form.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", "cboShopName"))
            Else
                form.Add(New KeyValuePair(Of String, String)(button, "Save"))
            End If
            Show(client.PostAsync(Url, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result)
        End Sub

        Public Function Field(ByVal name As String, Optional ByVal index As Integer = 0) As String
            ' index counts only fields with this name, so ("txtWarningTime", 2) is the third
            ' sale-mode row. A missing name or index throws.
            Return Fields.Where(Function(f) f.Key = name).ElementAt(index).Value
        End Function

        Public Sub SetField(ByVal name As String, ByVal index As Integer, ByVal value As String)
            ' Finds the position in Fields of the index-th field with this name, so the form keeps
            ' its document order.
            Dim i = Enumerable.Range(0, Fields.Count).Where(Function(n) Fields(n).Key = name).ElementAt(index)
            Fields(i) = New KeyValuePair(Of String, String)(name, value)
        End Sub

        Private Sub Show(ByVal page As String)
            Html = page
            Fields.Clear()
            ' Singleline lets the select pattern run across the lines of its options.
            For Each m As Match In Regex.Matches(page, "<input[^>]*>|<select[^>]*>.*?</select>", RegexOptions.Singleline)
                Dim options = Regex.Matches(m.Value, "<option[^>]*>").Cast(Of Match)().Select(Function(o) o.Value).ToList()
                ' Like a browser, this uses the selected option, or the first one when none is
                ' selected.
                Dim chosen = If(options.FirstOrDefault(Function(o) o.Contains("selected")), options.FirstOrDefault())
                Dim value = Attr(If(m.Value.StartsWith("<select"), If(chosen, ""), m.Value), "value")
                ' Values are decoded so tests compare them as they were typed.
                Fields.Add(New KeyValuePair(Of String, String)(Attr(m.Value, "name"), WebUtility.HtmlDecode(value)))
            Next
        End Sub

        Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
            ' Takes the value in single or double quotes; a missing attribute gives "".
            Return Regex.Match(tag, "\b" & name & "=[""']([^""']*)[""']").Groups(1).Value
        End Function
    End Class

    'A file of the site, changed by edit while action runs
    Private Shared Sub WithSiteFile(ByVal name As String, ByVal edit As Func(Of String, String), ByVal action As Action)
        Dim dir = New DirectoryInfo(AppContext.BaseDirectory)
        ' Walks up from the test output folder until a src folder holding the file is found.
        Do Until File.Exists(Path.Combine(dir.FullName, "src", name))
            dir = dir.Parent
        Loop
        Dim filePath = Path.Combine(dir.FullName, "src", name)
        Dim original = File.ReadAllText(filePath)
        File.WriteAllText(filePath, edit(original))
        Try
            action()
        Finally
            ' Finally puts the original text back even when the action's asserts fail.
            File.WriteAllText(filePath, original)
        End Try
    End Sub

    <Fact>
    Public Sub OpeningShowsFirstShopWithSavedValuesAndDefaults()
        Dim b As New Browser
        b.Open()
        Assert.Equal("1", b.Field("cboShopName"))
        Assert.Contains(">S01 : Central Shop</td>", b.Html)
        ' Each hidden value is "shop:sale mode", with one per sale mode of shop 1.
        Assert.Equal({"1:1", "1:2", "1:3"}, b.Fields.Where(Function(f) f.Key = "hdShopSaleModeID").Select(Function(f) f.Value))
        'Dine In is saved; Delivery has nothing saved and shows the defaults
        Assert.Equal({"7", "15", "3", "1", "2", "1", "1", "1"}, {b.Field("txtWarningTime"), b.Field("txtCriticalTime"), b.Field("txtDisplayTimeAfterFinish"),
            b.Field("cboIsPrintToPrinter"), b.Field("cboIsPrintSummaryToPrinter"), b.Field("cboSummaryPrinterID"), b.Field("cboInsertToKDSTransaction"), b.Field("cboKDSSummaryType")})
        Assert.Equal({"5", "10", "2", "0", "0", "-1", "0", "0"}, {b.Field("txtWarningTime", 2), b.Field("txtCriticalTime", 2), b.Field("txtDisplayTimeAfterFinish", 2),
            b.Field("cboIsPrintToPrinter", 2), b.Field("cboIsPrintSummaryToPrinter", 2), b.Field("cboSummaryPrinterID", 2), b.Field("cboInsertToKDSTransaction", 2), b.Field("cboKDSSummaryType", 2)})
        ' Checks the hidden setting of the second sale-mode row.
        Assert.Equal("1:1:1", b.Field("hdKDSSaleModeSetting", 1))
        'Names from the database show as text
        Assert.Contains(">Delivery &lt;Rider&gt;</td>", b.Html)
        Assert.Contains(">Bar Printer &lt;Upstairs&gt;</option>", b.Html)
    End Sub

    <Fact>
    Public Sub ChoosingAShopOrAllShopsShowsTheirSettings()
        Dim b As New Browser
        b.Open()
        b.SetField("cboShopName", 0, "2")
        b.Post(Nothing)
        Assert.Equal({"2:1", "2:2", "2:3"}, b.Fields.Where(Function(f) f.Key = "hdShopSaleModeID").Select(Function(f) f.Value))
        Assert.DoesNotContain(">S01 : Central Shop</td>", b.Html)

        b.SetField("cboShopName", 0, "0")
        b.Post(Nothing)
        ' Three shops with three sale modes each give nine rows.
        Assert.Equal(9, b.Fields.Where(Function(f) f.Key = "hdShopSaleModeID").Count())
        Assert.Contains(">S01 : Central Shop</td>", b.Html)
        Assert.Contains(">S03 : Riverside Shop &lt;Pier 3&gt;</td>", b.Html)
    End Sub

    <Theory>
    <InlineData("cmdSaveData", "2")>
    <InlineData("cmdSaveData2", "3")>
    Public Sub SavingKeepsChangedValuesAndLettersAsZero(ByVal button As String, ByVal shop As String)
        Dim b As New Browser
        b.Open()
        b.SetField("cboShopName", 0, shop)
        b.Post(Nothing)
        b.SetField("txtWarningTime", 0, "12")
        ' Letters in a number box are saved as 0, as the final assert shows.
        b.SetField("txtCriticalTime", 0, "abc")
        b.SetField("txtDisplayTimeAfterFinish", 0, "1,5")
        b.SetField("cboSummaryPrinterID", 0, "2")
        b.SetField("cboKDSSummaryType", 2, "1")
        b.SetField("hdKDSSaleModeSetting", 1, "1:0:1")
        b.Post(button)
        Assert.Matches("Updated \w+, .*\d{4}", b.Html)

        ' A new session must read the values back from the database rather than from the first
        ' browser's session.
        Dim fresh As New Browser
        fresh.Open()
        fresh.SetField("cboShopName", 0, shop)
        fresh.Post(Nothing)
        'A comma typed in a box leaves the next row's value in place
        Assert.Equal({"12", "0", "2", "2", "1", "1:0:1"}, {fresh.Field("txtWarningTime"), fresh.Field("txtCriticalTime"), fresh.Field("txtDisplayTimeAfterFinish", 1),
            fresh.Field("cboSummaryPrinterID"), fresh.Field("cboKDSSummaryType", 2), fresh.Field("hdKDSSaleModeSetting", 1)})
    End Sub

    <Fact>
    Public Sub FailedSaveKeepsTheSavedSettings()
        Dim b As New Browser
        b.Open()
        b.SetField("txtWarningTime", 0, "1")
        ' This is above the Int32 maximum of 2147483647, so reading it overflows.
        b.SetField("txtWarningTime", 2, "99999999999")
        b.Post("cmdSaveData")
        Assert.Contains("OverflowException", b.Html)

        b.Open()
        ' The first row still shows 7 and not 1, so the first row's change did not survive the
        ' failed save.
        Assert.Equal("7", b.Field("txtWarningTime"))
    End Sub

    <Fact>
    Public Sub TextsComeFromTheLanguageFileOrThePageDefaults()
        ' Renames the header and deletes the Save text, so the button has to fall back on the
        ' page's default.
        WithSiteFile("Language09.xml",
            Function(xml) xml.Replace("""KDS Sale Mode Setting""", """KDS Test Header""").Replace("<Text TableID=""9016"" TextID=""2"" Lang1=""Save"" />", ""),
            Sub()
                Dim b As New Browser
                b.Open()
                Assert.Contains("<span id=""lblHeader"">KDS Test Header</span>", b.Html)
                Assert.Equal("Save", b.Field("cmdSaveData"))
            End Sub)
        'A broken file shows its error
        WithSiteFile("Language09.xml", Function(xml) xml.Substring(0, xml.Length \ 2),
            Sub()
                Dim b As New Browser
                b.Open()
                Assert.Contains("<div id=""dvErrorMsg"">System.Xml.XmlException", b.Html)
            End Sub)
    End Sub

    <Fact>
    Public Sub WithoutTestDataTheSignInCheckDeniesAccess()
        WithSiteFile("Web.config", Function(config) config.Replace("""ForTestData"" value=""1""", """ForTestData"" value=""0"""),
            Sub()
                Dim b As New Browser
                ' Web.config changed, so the page is reopened until the restarted site denies
                ' access.
                b.OpenUntil("Access Denied.", True)
                Assert.Contains("Access Denied.", b.Html)
                Assert.Contains("<div id=""dvDisplaySetting""></div>", b.Html)
            End Sub)
        ' Once the file is restored, this waits for the site to restart again so later tests see
        ' normal access.
        Call New Browser().OpenUntil("Access Denied.", False)
    End Sub
End Class
