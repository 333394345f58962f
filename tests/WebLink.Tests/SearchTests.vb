Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Xml
Imports WLConfigUtility
Imports Xunit

''' <summary>
''' Searching the sample repository as a signed-in visitor: the advanced form and the masthead quick search of
''' Search.aspx with their results, a designed search form in CustomSearch9.aspx, the search JSON services and the pages
''' of the other version that hand their settings to the browser.
''' </summary>
<Collection(HostedSite.Collection)>
Public Class SearchTests

    ''' <summary>The name of the first input that follows a text of the page.</summary>
    Private Shared Function InputAfter(page As SiteResponse, text As String) As String
        ' The lazy [\s\S]*? crosses line breaks and stops at the first input after the text. It
        ' only finds an input whose name is its first attribute. If the text or the input is
        ' missing, the group is empty and callers get "" rather than an error. The name is
        ' HTML-decoded so that it can be posted back as the raw field name.
        Return WebUtility.HtmlDecode(Regex.Match(page.Body, Regex.Escape(text) & "[\s\S]*?<input name=""([^""]+)""").Groups(1).Value)
    End Function

    ''' <summary>The ids of the entries in the list of results, in their order.</summary>
    Private Shared Function ResultIds(page As SiteResponse) As List(Of Integer)
        ' Folder hits link to Browse.aspx and document hits link to DocView.aspx, so both are
        ' matched. The ids come in page order, and a page with no hits gives an empty list, which
        ' the no-match test relies on.
        Return Regex.Matches(page.Body, "class=""SearchResultLink"" href=""(?:DocView|Browse)\.aspx\?id=(\d+)").Cast(Of Match)().Select(Function(m) Integer.Parse(m.Groups(1).Value)).ToList()
    End Function

    ''' <summary>The names of the entries in the grid of results, in their order.</summary>
    Private Shared Function GridNames(page As SiteResponse) As List(Of String)
        ' A row's name is the span written directly before its icon-text span. Duplicates are
        ' kept: a shortcut and its target with the same name give two equal entries.
        Return Regex.Matches(page.Body, "<span>([^<]+)</span><span class=""EntryRowIconText"">").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ''' <summary>Search.aspx with the blocks of the advanced form chosen in its "Customize search" list (by their names).</summary>
    Private Shared Function SearchFormWith(visitor As Visitor, ParamArray blocks As String()) As SiteResponse
        ' A fresh GET gives the form and its view state before any block is chosen.
        Dim page As SiteResponse = visitor.Visit("Search.aspx")
        For Each block As String In blocks
            ' The list's name is read again from the page the last postback returned, so each pass
            ' posts back the fields of the form as it stands now.
            Dim list As String = Regex.Match(page.Body, "<select name=""([^""]+)"" class=""SearchFormCustomizeDropDown""").Groups(1).Value
            ' The block's text is matched against the option text to get its numeric value. If no
            ' option has that text, the value is "" and an empty choice is posted.
            Dim value As String = Regex.Match(page.Body, "<option value=""(\d+)"">" & block & "</option>").Groups(1).Value
            ' The list itself is the event target, as its automatic postback would be, and the
            ' chosen value overrides the option PostBack read as selected. Each returned page
            ' becomes the base of the next pass, so the blocks add up on one form.
            page = visitor.Visit("Search.aspx", PostBack(page, list, New Dictionary(Of String, String) From {{list, value}}))
            ' Every postback must render the form again, not fail or redirect.
            Assert.Equal(200, page.Status)
        Next
        Return page
    End Function

    ''' <summary>
    ''' Fires the Run button from the scraped form, with the criteria laid over its fields. A
    ''' criterion of Nothing drops that field, and Nothing for the whole dictionary posts the form
    ''' as it is.
    ''' </summary>
    Private Shared Function RunSearch(visitor As Visitor, form As SiteResponse, criteria As Dictionary(Of String, String)) As SiteResponse
        Return visitor.Visit("Search.aspx", PostBack(form, "RunButton", criteria))
    End Function

    <Fact>
    Public Sub NameSearchFindsTheDocumentsWithMatchingNames()
        ' SignedIn throws when the sign-in page does not confirm, so every test below starts from
        ' a signed-in browser.
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim form As SiteResponse = SearchFormWith(visitor, "Name")
        ' The masthead's help link opens the topic of the search page.
        Assert.Contains("<a id=""HelpLink"" href=""help/search.htm"" target=""_blank"">", form.Body)
        Dim nameBox As String = InputAfter(form, "Find entries whose name contains:")
        ' Each type box is found by its label. Mapping its name to Nothing in the criteria removes
        ' it from the post, which unticks Folder and Shortcut so that only documents can match.
        Dim folders As String = Regex.Match(form.Body, "name=""([^""]+)"" checked=""checked"" /><label for=""[^""]+"">Folder</label>").Groups(1).Value
        Dim shortcuts As String = Regex.Match(form.Body, "name=""([^""]+)"" checked=""checked"" /><label for=""[^""]+"">Shortcut</label>").Groups(1).Value
        ' The trailing * lets any name that starts with Invoice match.
        Dim results As SiteResponse = RunSearch(visitor, form, New Dictionary(Of String, String) From {{nameBox, "Invoice*"}, {folders, Nothing}, {shortcuts, Nothing}})
        Assert.Equal({10, 11}, ResultIds(results))
        Assert.Contains("Results 1-2 of 2", results.Body)
    End Sub

    <Fact>
    Public Sub TextSearchFindsTheDocumentsWhosePagesHoldThePhrase()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim form As SiteResponse = SearchFormWith(visitor, "Text")
        ' The phrase box is the first input after the "Phrase" label and its line break.
        Dim results As SiteResponse = RunSearch(visitor, form, New Dictionary(Of String, String) From {{InputAfter(form, "Phrase<br>"), "delivered on"}})
        Assert.Equal({12, 13}, ResultIds(results))
        ' The context of each hit, with the words found marked.
        Assert.Contains("<span class=""SearchHighlight"">Delivered</span> on 14 March 2024", results.Body)
        ' The phrase choice stays ticked, so the next postback still posts it (Mono refuses a radio group posting none).
        Assert.Matches("type=""radio"" name=""[^""]+BooleanType"" value=""PhraseRadio"" checked=""checked""", results.Body)
    End Sub

    <Fact>
    Public Sub FieldSearchFindsTheDocumentsOfTheTemplateWithTheFieldValue()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim form As SiteResponse = SearchFormWith(visitor, "Template")
        Assert.Contains("<option selected=""selected"" value=""1"">Invoice</option>", form.Body)
        ' The Status list is located by the label text written just before it.
        Dim status As String = Regex.Match(form.Body, "Status<br><select name=""([^""]+)""").Groups(1).Value
        Dim results As SiteResponse = RunSearch(visitor, form, New Dictionary(Of String, String) From {{status, "Paid"}})
        ' Invoice 1001 and the shortcut to it in Correspondence.
        Assert.Equal({10, 17}, ResultIds(results))
        Assert.Contains("<span class=""FieldDisplayValue"">Acme Corporation</span>", results.Body)
        ' A single match opens the document itself.
        results = RunSearch(visitor, SearchFormWith(visitor, "Template"), New Dictionary(Of String, String) From {{status, "Open"}})
        ' Only the start is fixed, because further query parameters follow the id.
        Assert.StartsWith("DocView.aspx?id=11&", visitor.Url)
    End Sub

    <Fact>
    Public Sub DateRangeSearchFindsTheDocumentsCreatedInTheRange()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim form As SiteResponse = SearchFormWith(visitor, "Creation Date")
        ' The two date boxes come in page order: the first is the start of the range and the
        ' second is its end.
        Dim dates As List(Of String) = Regex.Matches(form.Body, "<input name=""([^""]+\$DateBox)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        Dim results As SiteResponse = RunSearch(visitor, form, New Dictionary(Of String, String) From {{dates(0), "3/1/2024"}, {dates(1), "3/31/2024"}})
        ' The ids are compared in the order the page lists them, not sorted.
        Assert.Equal({12, 10, 16}, ResultIds(results))
    End Sub

    <Fact>
    Public Sub ASearchWithNoMatchShowsTheNoResultsText()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim form As SiteResponse = visitor.Visit("Search.aspx")
        Dim results As SiteResponse = RunSearch(visitor, form, New Dictionary(Of String, String) From {{InputAfter(form, "Search for:"), "zebra"}})
        Assert.Empty(ResultIds(results))
        Assert.Contains("<span class=""NoSearchResults"">No results found</span>", results.Body)
    End Sub

    <Fact>
    Public Sub AnEmptySearchGivesTheCodesMessage()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim form As SiteResponse = visitor.Visit("Search.aspx")
        ' Nothing as criteria posts the untouched form, which holds no search text at all.
        Dim empty As SiteResponse = RunSearch(visitor, form, Nothing)
        Assert.Equal(200, empty.Status)
        Assert.Contains("alert(""No valid search criteria were entered."")", empty.Body)
        ' Also after a search that ran.
        Dim results As SiteResponse = RunSearch(visitor, form, New Dictionary(Of String, String) From {{InputAfter(form, "Search for:"), "acme"}})
        Assert.NotEmpty(ResultIds(results))
        ' The post is built from the results page, so its view state carries the search that ran.
        ' The box name still comes from the first form, which takes the box to have the same name
        ' on both pages.
        empty = RunSearch(visitor, results, New Dictionary(Of String, String) From {{InputAfter(form, "Search for:"), ""}})
        Assert.Equal(200, empty.Status)
        Assert.Contains("alert(""No valid search criteria were entered."")", empty.Body)
    End Sub

    <Fact>
    Public Sub TheMastheadQuickSearchFindsPartWordsInTheChosenFolder()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' Partial matches are on: a part of a word finds the names it is in (the whole repository).
        Dim everywhere As SiteResponse = visitor.Visit("Search.aspx", New Dictionary(Of String, String) From {{"searchBox", "voic"}, {"searchLoc", "1"}, {"searchFolderID", "1"}})
        Assert.Equal({10, 17, 11, 2}, ResultIds(everywhere))
        ' A folder among the hits opens the folder.
        Assert.Contains("class=""SearchResultLink"" href=""Browse.aspx?id=2&amp;", everywhere.Body)
        ' The current folder: Invoices (2).
        Dim inFolder As SiteResponse = visitor.Visit("Search.aspx", New Dictionary(Of String, String) From {{"searchBox", "acme"}, {"searchLoc", "0"}, {"searchFolderID", "2"}})
        Assert.Equal({12, 10}, ResultIds(inFolder))
    End Sub

    <Fact>
    Public Sub TheSampleConfigurationListsTheDocumentWithMostHitsFirst()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim results As SiteResponse = visitor.Visit("Search.aspx", New Dictionary(Of String, String) From {{"searchBox", "2024"}, {"searchLoc", "1"}, {"searchFolderID", "1"}})
        ' Meeting minutes (13) holds 2024 on two pages, the others on one.
        Assert.Equal(13, ResultIds(results).First())
        Assert.Contains("class=""CurrentSortDiv"">Relevance</div>", results.Body)
        ' When the page has no option with blank text, the match value is empty and the check
        ' holds.
        Assert.DoesNotContain("<option value=""C:", Regex.Match(results.Body, "<option[^>]*>\s*</option>").Value)
    End Sub

    <Fact>
    Public Sub TheConfiguredSortOfTheResultsIsFollowed()
        ' Each block signs in a new visitor with no cookies, so no sort kept from an earlier
        ' search carries into the results.
        Dim quickSearch As New Dictionary(Of String, String) From {{"searchBox", "invoice"}, {"searchLoc", "1"}, {"searchFolderID", "1"}}
        ' With no column configured the sort menu offers no blank choice.
        Using New VirtualDirectorySettings("SearchResultsSortColumn", "")
            Dim results As SiteResponse = Visitor.SignedIn("admin", "admin").Visit("Search.aspx", quickSearch)
            Assert.Contains("<li title=""Relevance"" ", results.Body)
            Assert.DoesNotContain("<li title="""" ", results.Body)
        End Using
        ' The grid follows the configured direction.
        Using New VirtualDirectorySettings("EnableSearchGridView", "True", "SearchResultsSortColumn", "Name", "SearchResultsSortDirection", "D")
            Dim results As SiteResponse = Visitor.SignedIn("admin", "admin").Visit("Search.aspx", quickSearch)
            ' Names are sorted descending. The two "Invoice 1001" entries are the document and the
            ' shortcut to it.
            Assert.Equal({"Invoices", "Invoice 1002", "Invoice 1001", "Invoice 1001"}, GridNames(results))
        End Using
    End Sub

    <Fact>
    Public Sub TheLastSearchIsShownAgainOnTheNextVisit()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' The search syntax travels escaped in the query string. It is the same name search the
        ' form-based test runs.
        Dim results As SiteResponse = visitor.Visit("Search.aspx?searchcommand=" & Uri.EscapeDataString("{LF:Name=""Invoice*"", type=""D""}"))
        Assert.Equal({10, 11}, ResultIds(results))
        ' A page between the two searches shows that the results are kept across visits and are
        ' not only in the last response.
        visitor.Visit("Browse.aspx?id=1")
        Dim again As SiteResponse = visitor.Visit("Search.aspx")
        Assert.Equal({10, 11}, ResultIds(again))
        Assert.DoesNotContain("No results yet", again.Body)
    End Sub

    <Fact>
    Public Sub ThePublicSiteGivesTheSearchFeedLink()
        ' WithConfiguration restores and re-reads the original file in a Finally block, so a
        ' failing assertion still leaves the sample configuration for the other tests.
        WithConfiguration(
            Function(config) config.Replace("AutoLogin=""False""", "AutoLogin=""True"""),
            Sub()
                Dim page As SiteResponse = Visitor.SignedIn("admin", "admin").Visit("Search.aspx?searchcommand=" & Uri.EscapeDataString("{LF:Name=""Invoice*""}"))
                ' The host part is matched loosely. The search command must appear percent-encoded
                ' in the feed address.
                Assert.Matches("<link rel=""alternate"" title=""Search feed"" href=""http://[^""]*/WebLink/rss/dbid/0/search/feed\.rss\?command=%7BLF%3AName%3D%22Invoice%2A%22%7D"" type=""application/rss\+xml"">", page.Body)
            End Sub)
    End Sub

    <Fact>
    Public Sub TheGridListsTheResultsAndKeepsTheSortInSearchPreferences()
        WithConfiguration(
            Function(config) config.Replace("<Settings ", "<Settings EnableSearchGridView=""True"" ").Replace("RelevanceRanking", "Name"),
            Sub()
                Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
                Dim form As SiteResponse = visitor.Visit("Search.aspx")
                Dim results As SiteResponse = RunSearch(visitor, form, New Dictionary(Of String, String) From {{InputAfter(form, "Search for:"), "invoice"}})
                Assert.Contains("id=""TheSearchResultsBrowserGrid""", results.Body)
                Assert.Equal({"Invoice 1001", "Invoice 1001", "Invoice 1002", "Invoices"}, GridNames(results))
                ' Sorting by the name they are sorted by: descending, kept in the SearchPreferences cookie for the next search.
                Dim nameSort As String = Regex.Match(results.Body, "id=""(TheSearchResultsBrowserGrid_ctl\d+_SortLink\d+)"" href=""[^""]*"">Name</a>").Groups(1).Value.Replace("_", "$")
                ' PostBack with the link as event target stands for the browser's call that the
                ' link's href makes.
                results = visitor.Visit("Search.aspx", PostBack(results, nameSort))
                Assert.Equal({"Invoices", "Invoice 1002", "Invoice 1001", "Invoice 1001"}, GridNames(results))
                ' A later search for every document, with no sort chosen, takes the descending
                ' name sort from the SearchPreferences cookie the visitor kept.
                Dim later As SiteResponse = visitor.Visit("Search.aspx?searchcommand=" & Uri.EscapeDataString("{LF:Name=""*"", type=""D""}"))
                Assert.Equal({"Welcome letter", "Price list", "Order confirmation 5521", "Meeting minutes", "Invoice 1002", "Invoice 1001", "Delivery note 1001"}, GridNames(later))
            End Sub)
    End Sub

    ''' <summary>
    ''' A search form as the designer saves it (SearchFormService.SaveSearchForm): its designer file, compiled by
    ''' WLConfigUtility's SearchFormCompiler into the file the custom search reads.
    ''' </summary>
    Private Shared Sub SaveInvoiceFinderForm()
        ' Reading Host starts the site on first use. This writes the install folder and the
        ' registry entry naming it before the form objects are built.
        HostedSite.Host.ToString()
        Dim searchForm As New WLSearchForm("Sample", "InvoiceFinder", New CustomizationHelper("", False, "WebLink")) With {
            .SearchName = "Invoice finder", .Description = "Invoices by customer and date", .Version = "10", .HasDesigner = True, .HasCompiledFile = True}
        Dim designer As XmlDocument = searchForm.GenerateBaseDesignerXml()
        Dim formNode As XmlNode = designer.SelectSingleNode("/Weblink.SearchFormDesigner/SearchForm")
        ' The designer's elements become a two-row table binding the Customer and Invoice Date
        ' fields, followed by a sort selector and Submit and Reset buttons.
        formNode.SelectSingleNode("SearchFormElements").InnerXml =
            "<FormElementTable Columns=""2"" Rows=""2""><TableRow><TableCell><FormElementText For=""Customer"">Customer name</FormElementText></TableCell>" &
            "<TableCell><FormElementInput BindType=""Field"" BindValue=""Customer"" InputType=""Textbox"" Required=""False"" MatchWholeWord=""False"" UseWildcards=""False""><List Definition=""Default"" Input=""DropDown"" /></FormElementInput></TableCell></TableRow>" &
            "<TableRow><TableCell><FormElementText For=""Invoice Date"">Invoice date</FormElementText></TableCell>" &
            "<TableCell><FormElementInput BindType=""Field"" BindValue=""Invoice Date"" InputType=""DateRange"" Required=""False"" MatchWholeWord=""False"" UseWildcards=""False""><List Definition=""Default"" Input=""DropDown"" /></FormElementInput></TableCell></TableRow></FormElementTable>" &
            "<FormElementSortSelector Label=""SORT_BY"" /><FormElementButton Action=""Submit"">Submit</FormElementButton><FormElementButton Action=""Reset"">Reset</FormElementButton>"
        ' Joining the constraints with And means that when both inputs are filled, both narrow the
        ' results.
        CType(formNode.SelectSingleNode("SearchConstraints"), XmlElement).SetAttribute("Join", "And")
        formNode.SelectSingleNode("SearchConstraints").InnerXml = "<BoundConstraint ConstraintInput=""Customer"" ComparisonType=""Equal"" /><BoundConstraint ConstraintInput=""Invoice Date"" ComparisonType=""Equal"" MatchWholeWord=""True"" />"
        ' These are the two choices the sort selector offers. They are the same values the test
        ' below posts as OptionList.
        formNode.SelectSingleNode("SortOptions").InnerXml = "<SortOption>8</SortOption><SortOption>fAmount</SortOption>"
        ' The designer file is saved first because the compiler works from the form whose designer
        ' path it names.
        designer.Save(searchForm.GetDesignerPath())
        ' In Visual Basic, Call is needed to invoke a method directly on a New expression.
        Call New WLControls.SearchFormCompiler(searchForm).Compile()

    End Sub

    <Fact>
    Public Sub ASavedSearchFormRunsFromCustomSearch9WithItsInputsAndSortChoice()
        ' Each test that needs the form saves it itself, since xunit sets no order between tests.
        ' Saving again writes the same files.
        SaveInvoiceFinderForm()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Const Url As String = "CustomSearch9.aspx?SearchName=InvoiceFinder&repo=Sample&dbid=0"
        Dim form As SiteResponse = visitor.Visit(Url)
        Assert.Equal(200, form.Status)
        Assert.Contains("<div id=""SearchDescriptionDiv"" class=""SearchDescription"">Invoices by customer and date</div>", form.Body)
        Assert.Contains("<label for=""Customer"">Customer name</label>", form.Body)
        Assert.Contains("<option value=""fAmount"">Amount</option>", form.Body)
        ' Every submit is built from the first GET of the form, not from the last results.
        ' SubmitButton marks the clicked button, and the event target stays empty. The From
        ' initializer adds to a copy, so the caller's dictionary is left as it was; a values
        ' dictionary that already held SubmitButton would make Add throw.
        Dim submit = Function(values As Dictionary(Of String, String)) visitor.Visit(Url, PostBack(form, "", New Dictionary(Of String, String)(values) From {{"SubmitButton", "Submit"}}))

        Assert.Equal({10, 17}, ResultIds(submit(New Dictionary(Of String, String) From {{"Customer", "Acme"}})))
        ' The range inputs are named after the field without its space, with _Begin and _End and
        ' then the date box.
        Dim range As New Dictionary(Of String, String) From {{"InvoiceDate_Begin$DateBox", "3/1/2024"}, {"InvoiceDate_End$DateBox", "4/30/2024"}}
        ' By name, then by amount (980.50 before 1250.00; the shortcut has no amount of its own).
        Assert.Equal({10, 17, 11}, ResultIds(submit(New Dictionary(Of String, String)(range) From {{"OptionList", "8"}})))
        Assert.Equal({17, 11, 10}, ResultIds(submit(New Dictionary(Of String, String)(range) From {{"OptionList", "fAmount"}})))
    End Sub

    <Fact>
    Public Sub SearchServiceGivesTheRepositorysSearchData()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' The body is trimmed so that whole JSON answers can be compared exactly.
        Dim ask = Function(method As String, args As String) visitor.PostJson("SearchService.ashx/" & method, args).Body.Trim()
        Assert.Contains("""fieldData"":[""Amount"",""Customer"",""Department"",""Invoice Date"",""Status""]", ask("GetFields", "{""repoName"":""Sample""}"))
        Assert.Contains("""templateData"":[""Invoice""]", ask("GetTemplates", "{""repoName"":""Sample""}"))
        Assert.Equal("{""data"":true}", ask("HasSearchRights", "{""repoName"":""Sample""}"))
        ' Index 4 counts from zero in the field list GetFields returns (Amount, Customer,
        ' Department, Invoice Date, Status), so it names Status, whose list values are Open, Paid
        ' and Overdue.
        Assert.Contains("""fieldValues"":[""Open"",""Paid"",""Overdue""]", ask("GetFieldListValues", "{""repoName"":""Sample"",""index"":4}"))
        Assert.Contains("""fieldData"":[""Customer"",""Amount"",""Invoice Date"",""Status""]", ask("RetrieveTemplateFields", "{""repoName"":""Sample"",""templateName"":""Invoice""}"))
        Assert.Contains("""tagData"":[""Confidential"",""Reviewed""]", ask("GetAllTags", "{""repoName"":""Sample""}"))
        Assert.Contains("""names"":[""Supporting document"",""Supported document""]", ask("GetEntryLinks", "{""repoName"":""Sample""}"))
        Assert.Contains("""volumeData"":[""DEFAULT""]", ask("getVolumeData", "{""repoName"":""Sample""}"))
        Assert.Equal("{""data"":""DN""}", ask("GetGeneralSearchOptions", "{""repoName"":""Sample""}"))
        ' The search syntax is itself a JSON string here, so its inner quotes are escaped twice:
        ' once for Visual Basic and once for JSON.
        Assert.Equal("{""data"":[""10"",""11""]}", ask("GetSearchListingIds", "{""repoName"":""Sample"",""searchSyn"":""{LF:Name=\""Invoice*\"",type=\""D\""}"",""searchUuid"":""""}"))
        Dim listing As String = ask("GetSearchListing", "{""repoName"":""Sample"",""searchSyn"":""{LF:Name=\""Invoice*\"",type=\""D\""}"",""searchUuid"":"""",""sortColumn"":"""",""startIdx"":0,""endIdx"":10,""getNewListing"":true,""sortOrder"":0,""displayInGridView"":false}")
        Assert.Contains("Invoice 1001", listing)
        Assert.Contains("Invoice 1002", listing)
        Assert.DoesNotContain("Delivery note", listing)
        ' The reader may search too, but is not shown what the closed folder holds.
        Dim reader As Visitor = Visitor.SignedIn("reader", "reader")
        ' The reader's search succeeds but lists nothing: an empty array, not a refusal.
        Assert.Equal("{""data"":[]}", reader.PostJson("SearchService.ashx/GetSearchListingIds", "{""repoName"":""Sample"",""searchSyn"":""{LF:Name=\""Welcome*\""}"",""searchUuid"":""""}").Body.Trim())
    End Sub

    <Fact>
    Public Sub CustomSearchServiceDescribesASavedFormAndBuildsItsQuery()
        SaveInvoiceFinderForm()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim info As String = visitor.PostJson("CustomSearchService.ashx/GetSearchFormInfo", "{""searchFormID"":""InvoiceFinder"",""repoName"":""Sample""}").Body
        Assert.Contains("""name"":""Invoice finder"",""description"":""Invoices by customer and date""", info)
        Assert.Contains("""innerText"":""Customer name""", info)
        Dim query As SiteResponse = visitor.PostJson("CustomSearchService.ashx/GetSearchQuery", "{""repoName"":""Sample"",""searchFormID"":""InvoiceFinder"",""queryValues"":{""Customer"":[""Acme""]}}")
        Assert.Equal(200, query.Status)
        ' With the form's Equal constraint, the value Acme becomes the query text
        ' [Customer]="*Acme*", shown escaped inside the JSON string.
        Assert.Equal("{""data"":""({[]:[Customer]=\""*Acme*\""})""}", query.Body.Trim())
        ' No values: the method's own refusal.
        Dim refused As SiteResponse = visitor.PostJson("CustomSearchService.ashx/GetSearchQuery", "{""repoName"":""Sample"",""searchFormID"":""InvoiceFinder"",""queryValues"":{}}")
        ' The refusal comes back as plain text, not as a JSON object.
        Assert.Equal("No input values", refused.Body.Trim())
    End Sub

    <Fact>
    Public Sub ThePagesOfTheOtherVersionHandTheirSettingsToTheBrowser()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' The lambda takes the JSON inside the PageParams script element. It gives "" when the
        ' element is missing, so the Contains checks then fail.
        Dim settings = Function(url As String) Regex.Match(visitor.Visit(url).Body, "<script type=""application/json"" id=""PageParams"" nonce=""[^""]+"">([^<]*)</script>").Groups(1).Value
        ' Search1.0 adds the repository to its own address when it has none.
        Dim search As String = settings("Search1.0.aspx")
        ' Visit followed the redirect that added dbid and repo, so Url holds the final address.
        Assert.Equal("Search1.0.aspx?dbid=0&repo=Sample", visitor.Url)
        Assert.Contains("""vdirName"":""WebLink""", search)
        Assert.Contains("""repoName"":""Sample"",""dbidRepoName"":""dbid=0&repo=Sample""", search)
        Assert.Contains("""hasRecordsManagement"":false", search)
        Assert.Contains("""showSearchLink"":true,""displaySearchResultsGrid"":false", settings("CustomSearch.aspx?repo=Sample&dbid=0"))
        Dim viewer As String = settings("DocViewer.aspx?id=10&repo=Sample&dbid=0")
        Assert.Contains("""hasExportRights"":true", viewer)
        Assert.Contains("""hasPrintRights"":true,""needsExportReason"":true", viewer)
    End Sub
End Class
