Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The welcome page, folder browsing and the JSON services of the browse screens, with a visitor signed in to the
''' sample repository behind the licence check.
''' </summary>
<Collection(HostedSite.Collection)>
Public Class BrowseTests

    ''' <summary>The names of the entries a browse page lists, in their order.</summary>
    Private Shared Function EntryNames(page As SiteResponse) As List(Of String)
        ' Each listed entry's name sits in a plain span directly before the span with class
        ' EntryRowIconText, and the regex captures the first span's text. A page listing three
        ' entries therefore gives three names in page order. Duplicates are kept: two entries that
        ' share a name give two equal items, which the grid assertions below rely on.
        Return Regex.Matches(page.Body, "<span>([^<]+)</span><span class=""EntryRowIconText"">").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    <Fact>
    Public Sub WelcomeShowsTheConfiguredTitleTextLogoBannerAndBookmarks()
        ' The configuration is edited as text before the body runs. The Settings element gains a
        ' custom title and welcome text in front of its DefaultDBID attribute. The empty Bookmarks
        ' element is replaced by one Sample bookmark of type FOLDER that points at entry 2.
        WithConfiguration(
            Function(config) config.Replace("<Settings DefaultDBID=""0""", "<Settings CustomTitle=""Sample archive"" CustomWelcomeText=""Find invoices here."" DefaultDBID=""0""").
                Replace("<Bookmarks />", "<Bookmarks><Repository Name=""Sample""><Bookmark Type=""FOLDER"" Link=""2"" Text=""All invoices"" /></Repository></Bookmarks>"),
            Sub()
                ' The assertions below match the rendered markup literally, so renaming element
                ' ids or classes, or reordering attributes in the welcome page, breaks them.
                Dim page As SiteResponse = Visitor.SignedIn("admin", "admin").Visit("Welcome.aspx")
                Assert.Equal(200, page.Status)
                Assert.Contains("<h1 class=""WelcomeTitle"">Sample archive</h1>", page.Body)
                Assert.Contains("<div class=""WelcomeText"">Find invoices here.</div>", page.Body)
                ' The logo and banner sources only need to contain their image names, so any path
                ' or query string around those names is accepted.
                Assert.Matches("<img src=""[^""]*WelcomeLogo[^""]*"" id=""WelcomeIcon""", page.Body)
                Assert.Matches("<img src=""[^""]*WelcomeSideBanner[^""]*"" id=""WelcomeBanner""", page.Body)
                ' The bookmark's Link value 2 becomes a Browse.aspx link for folder 2. The
                ' ampersand is HTML-encoded in the href, hence &amp; in the pattern, and further
                ' query parameters may follow it before the closing quote.
                Assert.Matches("<a href=""[^""]*Browse\.aspx\?id=2&amp;[^""]*"">All invoices</a>", page.Body)
            End Sub)
    End Sub

    <Fact>
    Public Sub APreferencesLinkTurnedOffIsHiddenByTheSitesStylesheet()
        ' ShowPreferencesLink is set to False for the Using block, and the settings object is
        ' disposed when the block ends.
        Using settings As New VirtualDirectorySettings("ShowPreferencesLink", "False")
            Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
            Dim page As SiteResponse = visitor.Visit("Welcome.aspx")
            Assert.Contains("<link href=""/WebLink/styles.css"" type=""text/css"" rel=""stylesheet"">", page.Body)
            ' The link is not removed from the markup. The page still renders PrefsLink but adds
            ' the HidePreferences class to its container, so hiding it depends on the stylesheet
            ' rule checked next.
            Assert.Matches("<div id=""TopRightLinks"" class=""TopRightLinks HidePreferences"">\s*<a id=""PrefsLink""", page.Body)
            ' The stylesheet is read from the hosted site's files on disk rather than requested.
            ' This confirms that the rule hiding PrefsLink under HidePreferences is present in the
            ' file the page links to.
            Assert.Matches("\.HidePreferences #PrefsLink \{ display: none; \}", File.ReadAllText(Path.Combine(HostedSite.Root, "WebLink", "styles.css")))
        End Using
    End Sub

    <Fact>
    Public Sub WelcomeQuickSearchShowsItsResultsInTheList()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim welcome As SiteResponse = visitor.Visit("Welcome.aspx")
        ' Before any search, the welcome page has no result list, so no document name appears in
        ' it.
        Assert.DoesNotContain("Invoice 1002", welcome.Body)
        ' The quick search text box's name is generated by the control tree, so it is read from
        ' the page. The regex captures the full name, beginning with Search$SearchForm$, of the
        ' text input.
        Dim searchBox As String = Regex.Match(welcome.Body, "name=""(Search\$SearchForm\$[^""]+)"" type=""text""").Groups(1).Value
        ' The welcome page's form is posted back with Search$RunButton as the event target and the
        ' term acme in the captured box.
        Dim results As SiteResponse = visitor.Visit("Welcome.aspx", PostBack(welcome, "Search$RunButton", New Dictionary(Of String, String) From {{searchBox, "acme"}}))
        Assert.Equal(200, results.Status)
        ' The visitor's final URL shows that the search stayed on the welcome page instead of
        ' moving to Search.aspx.
        Assert.StartsWith("Welcome.aspx", visitor.Url)
        ' Searching acme matches documents 10 and 12 but not 11, so the first two appear as
        ' DocView links and the third does not.
        Assert.Contains("DocView.aspx?id=10", results.Body)
        Assert.Contains("DocView.aspx?id=12", results.Body)
        Assert.DoesNotContain("DocView.aspx?id=11", results.Body)
    End Sub

    <Fact>
    Public Sub WelcomeQuickSearchShowsItsResultsInTheGridWhenTheVirtualDirectoryEnablesIt()
        ' Two text edits are made. The Settings element gains EnableWelcomeGridView as its first
        ' attribute, and every occurrence of RelevanceRanking becomes Name. The name-ordered lists
        ' asserted below depend on the second edit.
        WithConfiguration(
            Function(config) config.Replace("<Settings ", "<Settings EnableWelcomeGridView=""True"" ").Replace("RelevanceRanking", "Name"),
            Sub()
                Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
                Dim page As SiteResponse = visitor.Visit("Welcome.aspx")
                ' The lambda captures the variable page, not its current value. Each call
                ' therefore reads the view state and the search box name from whatever page was
                ' assigned last, so the second search posts back from the first search's results.
                Dim search = Function(term As String) visitor.Visit("Welcome.aspx", PostBack(page, "Search$RunButton", New Dictionary(Of String, String) From {{Regex.Match(page.Body, "name=""(Search\$SearchForm\$[^""]+)"" type=""text""").Groups(1).Value, term}}))
                page = search("invoice")
                Assert.Contains("id=""TheSearchResultsBrowserGrid""", page.Body)
                Assert.DoesNotContain("id=""TheSearchResults""", page.Body)
                ' The folder Invoices matches too. Invoice 1001 appears twice because two entries
                ' share that name.
                Assert.Equal({"Invoice 1001", "Invoice 1001", "Invoice 1002", "Invoices"}, EntryNames(page))
                ' A second search from the results page lists its own results.
                page = search("1001")
                Assert.Equal(200, page.Status)
                ' Searching 1001 lists the delivery note and both Invoice 1001 entries in name
                ' order. None of the first search's other results remain.
                Assert.Equal({"Delivery note 1001", "Invoice 1001", "Invoice 1001"}, EntryNames(page))
            End Sub)
    End Sub

    <Fact>
    Public Sub BrowseListsTheEntriesWithTheColumnsChosenWithColumnSelect()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' The column picker saves the choice through the folder listing service into the BrowseColumns cookie.
        Dim saved As SiteResponse = visitor.PostJson("FolderListingService.ashx/W_SaveSelectedColumnsToCookie",
            "{""repoName"":""Sample"",""cookieName"":""BrowseColumns"",""selectedColumns"":[{""name"":""Name""},{""name"":""TemplateName""},{""name"":""f_Customer""},{""name"":""f_Amount""}]}")
        Assert.Equal(200, saved.Status)
        Dim page As SiteResponse = visitor.Visit("Browse.aspx?id=2")
        ' From the table head onward, every tag is replaced by a bar, leaving the cell texts
        ' separated by runs of bars. The patterns below use \|+ so that nested tags and empty
        ' cells between texts are tolerated.
        Dim table As String = Regex.Replace(page.Body.Substring(page.Body.IndexOf("<thead>")), "<[^>]+>", "|")
        ' The header shows the saved columns after the ID column, in their chosen order. Display
        ' names replace the saved names: Template for TemplateName, Customer for f_Customer and
        ' Amount for f_Amount.
        Assert.Matches("\|ID\|+Name\|+Template\|+Customer\|+Amount\|", table)
        ' The entry's name appears before and after its icon text, followed by the template name
        ' and the two field values.
        Assert.Matches("\|Invoice 1001\|+Icon\|+Invoice 1001\|+Invoice\|+Acme Corporation\|+1250.00\|", table)
        ' The delivery note has no template and no customer or amount, so only empty cells follow
        ' its name.
        Assert.Matches("\|Delivery note 1001\|+Icon\|+Delivery note 1001\|+\|+\|+\|", table)
    End Sub

    <Fact>
    Public Sub BrowseShowsTheFoldersMetadataAndBreadcrumb()
        Dim page As SiteResponse = Visitor.SignedIn("admin", "admin").Visit("Browse.aspx?id=2")
        Assert.Equal(200, page.Status)
        ' The title starts with the folder's name followed by a dash, with optional whitespace
        ' before it.
        Assert.Matches("<title>\s*Invoices - ", page.Body)
        ' The folder's properties as the panel shows them (folderdisplay.xsl), not the control's XML.
        Assert.Contains("<div class=""FieldDisplayName"">Full path</div><div class=""FieldDisplayValue"">Sample\Invoices </div>", page.Body)
        ' No raw EntryProperty element from the control's XML appears in the page, so the folder's
        ' properties went through the display transform.
        Assert.DoesNotContain("<EntryProperty", page.Body)
        ' The root breadcrumb posts back through FolderBreadcrumbNavigation with argument 1, the
        ' root folder's id, and the single quotes in that script are HTML-encoded as &#39;. The
        ' current folder comes last as a non-clickable segment after the separator.
        Assert.Matches("__doPostBack\(&#39;FolderBreadcrumbNavigation&#39;,&#39;1&#39;\)"">Sample</a><span class=""BreadcrumbSeparator"">&gt;</span><a class=""NonClickableBreadcrumb""[^>]*>Invoices</a>", page.Body)
    End Sub

    <Fact>
    Public Sub SortingByNameDescendingReversesTheListAndIsKeptInThePreferencesCookie()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim page As SiteResponse = visitor.Visit("Browse.aspx?id=3")
        ' Folder 3 contains a shortcut, so its listing includes an entry labelled as type
        ' Shortcut.
        Assert.Contains("aria-label=""Entry type Shortcut""", page.Body)
        ' The Name header's sort link has a generated client id with underscores. Replacing them
        ' with dollar signs gives the unique name a postback needs as its event target, so
        ' TheDocumentBrowser_ctl05_SortLink2 becomes TheDocumentBrowser$ctl05$SortLink2.
        Dim nameSortLink As String = Regex.Match(page.Body, "id=""(TheDocumentBrowser_ctl\d+_SortLink\d+)"" href=""[^""]*"">Name</a>").Groups(1).Value.Replace("_", "$")
        ' The first click sorts by name ascending. Clicking the same link again from the resulting
        ' page reverses the order.
        page = visitor.Visit("Browse.aspx?id=3", PostBack(page, nameSortLink))
        Dim ascending As List(Of String) = EntryNames(page)
        Assert.Equal({"Invoice 1001", "Meeting minutes", "Order confirmation 5521", "Price list"}, ascending)
        page = visitor.Visit("Browse.aspx?id=3", PostBack(page, nameSortLink))
        ' Enumerable.Reverse is called explicitly because List(Of T).Reverse is an in-place Sub
        ' with no result, and calling it would also change ascending, which the next assertion
        ' still needs.
        Assert.Equal(Enumerable.Reverse(ascending), EntryNames(page))
        ' A later visit takes the sort from the BrowsePreferences cookie.
        Assert.Equal(Enumerable.Reverse(ascending), EntryNames(visitor.Visit("Browse.aspx?id=3")))
    End Sub

    <Fact>
    Public Sub RowUrlsPageThroughTheFolder()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim first As SiteResponse = visitor.Visit("Browse.aspx?id=3")
        ' The view state is base64. Decoded as UTF-8, its text contains folder 3's row URL
        ' template, with {0} where the row number goes.
        Assert.Contains("/WebLink/fol/3/Row{0}.aspx?repo=Sample", Text.Encoding.UTF8.GetString(Convert.FromBase64String(first.FieldValue("id=""__VIEWSTATE"" value=""([^""]*)"""))))
        ' Row2 starts the listing at the second entry. With entries a, b, c and d, it lists b, c
        ' and d, which equals the first listing with one entry skipped.
        Dim fromRow2 As SiteResponse = visitor.Visit("fol/3/Row2.aspx?repo=Sample&dbid=0")
        Assert.Equal(200, fromRow2.Status)
        Assert.Equal(EntryNames(first).Skip(1), EntryNames(fromRow2))
    End Sub

    <Fact>
    Public Sub BrowseGivesTheFoldersRssLinkWhenTheRepositorySignsInByItself()
        ' The folder page advertises an RSS feed only when AutoLogin is turned on in the
        ' configuration. The feed URL carries database id 0 and folder 2.
        WithConfiguration(
            Function(config) config.Replace("AutoLogin=""False""", "AutoLogin=""True"""),
            Sub()
                Dim page As SiteResponse = Visitor.SignedIn("admin", "admin").Visit("Browse.aspx?id=2")
                Assert.Matches("<link rel=""alternate"" title=""[^""]+"" href=""http://[^""]*/WebLink/rss/dbid/0/folder/2/feed\.rss"" type=""application/rss\+xml"">", page.Body)
            End Sub)
        ' Outside WithConfiguration, the same page has no feed link, so the AutoLogin edit applies
        ' only inside the body.
        Assert.DoesNotContain("application/rss+xml", Visitor.SignedIn("admin", "admin").Visit("Browse.aspx?id=2").Body)
    End Sub

    <Fact>
    Public Sub BrowseLinksToDocumentsFoldersAndPostsItsSearchBoxToSearch()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim root As SiteResponse = visitor.Visit("Browse.aspx?id=1")
        ' Folder links carry dbid and repo after the id, with the ampersands HTML-encoded.
        Assert.Contains("href=""Browse.aspx?id=2&amp;dbid=0&amp;repo=Sample""", root.Body)
        Dim invoices As SiteResponse = visitor.Visit("Browse.aspx?id=2")
        Assert.Contains("DocView.aspx?id=10&amp;dbid=0&amp;repo=Sample", invoices.Body)
        ' One onclick (a browser keeps only the first): the search's running indicator, then the post to Search.aspx, which
        ' the image itself submits (no client submit that names it as the event target), as Search.aspx's quick search expects.
        Dim button As String = Regex.Match(invoices.Body, "<input type=""image"" name=""searchButton""[^>]*>").Value
        ' Only the button's own tag is searched, so onclick attributes elsewhere on the page do
        ' not affect the count.
        Assert.Single(Regex.Matches(button, " onclick="))
        ' Inside the attribute, quotes appear as &quot; and the target URL's ampersand as &amp;.
        ' The post goes to Search.aspx with an empty event argument and the four flags false.
        Assert.Matches("onclick=""ShowSearchRunning\(\);[^""]*WebForm_DoPostback\(&quot;searchButton&quot;,&quot;&quot;,&quot;Search\.aspx\?repo=Sample&amp;dbid=0&quot;,false,false,false,false,null\)""", button)
        ' The hidden searchFolderID field carries the current folder, 2, in the form posted to
        ' Search.aspx.
        Assert.Contains("<input name=""searchFolderID"" id=""searchFolderID"" type=""hidden"" value=""2"" />", invoices.Body)
    End Sub

    <Fact>
    Public Sub TheRestrictedUserDoesNotSeeTheFolderClosedToThem()
        Dim visitor As Visitor = Visitor.SignedIn("reader", "reader")
        ' The reader sees two root folders, where the administrator sees a third (HR) as well.
        Assert.Equal({"Invoices", "Correspondence"}, EntryNames(visitor.Visit("Browse.aspx?id=1")))
        ' Asked for by id, the closed folder gives the root instead.
        Dim closed As SiteResponse = visitor.Visit("Browse.aspx?id=4")
        Assert.DoesNotContain("Welcome letter", closed.Body)
        Assert.Equal({"Invoices", "Correspondence"}, EntryNames(closed))
        ' The JSON service does not fall back to the root. It reports the refusal in its body,
        ' with the entry id in the message.
        Dim listing As SiteResponse = visitor.PostJson("FolderListingService.ashx/GetFolderListing", "{""repoName"":""Sample"",""folderId"":4,""sortColumn"":"""",""sortAscending"":true,""start"":0,""end"":20}")
        Assert.Contains("""failed"":true,""errMsg"":""Access denied to entry 4.""", listing.Body)
    End Sub

    <Fact>
    Public Sub AFolderIdThatDoesNotExistGivesTheServicesErrorAndBrowseFallsBackToTheRoot()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim listing As SiteResponse = visitor.PostJson("FolderListingService.ashx/GetFolderListing", "{""repoName"":""Sample"",""folderId"":999,""sortColumn"":"""",""sortAscending"":true,""start"":0,""end"":20}")
        ' A missing folder still answers 200. The failure shows only in the JSON's failed flag and
        ' errMsg.
        Assert.Equal(200, listing.Status)
        Assert.Contains("""failed"":true,""errMsg"":""Entry 999 was not found.""", listing.Body)
        ' Unlike the service, the page shows the root listing, which for the administrator holds
        ' all three root folders.
        Assert.Equal({"Invoices", "Correspondence", "HR"}, EntryNames(visitor.Visit("Browse.aspx?id=999")))
    End Sub

    <Fact>
    Public Sub FolderListingServiceListsTheFolderWithItsColumnsBreadcrumbsAndIds()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' The listing is sorted by name descending over indexes 0 to 20, a range that covers all
        ' three entries of folder 2.
        Dim listing As SiteResponse = visitor.PostJson("FolderListingService.ashx/GetFolderListing", "{""repoName"":""Sample"",""folderId"":2,""sortColumn"":""Name"",""sortAscending"":false,""start"":0,""end"":20}")
        Assert.Equal(200, listing.Status)
        Assert.Contains("""failed"":false", listing.Body)
        Assert.Contains("{""displayName"":""Name"",""name"":""Name""", listing.Body)
        ' The .* between names makes the pattern check only the order: 11, 10, then 12, by name
        ' descending.
        Assert.Matches("""name"":""Invoice 1002"",""entryId"":11.*""name"":""Invoice 1001"",""entryId"":10.*""name"":""Delivery note 1001"",""entryId"":12", listing.Body)
        Assert.Contains("""totalEntries"":3", listing.Body)
        ' The ids come as strings in ascending name order, the reverse of the listing above: 12
        ' (Delivery note 1001), then 10, then 11.
        Assert.Contains("{""data"":[""12"",""10"",""11""]}", visitor.PostJson("FolderListingService.ashx/GetFolderListingIds", "{""repoName"":""Sample"",""folderId"":2,""sortColumn"":""Name"",""sortAscending"":true}").Body)
        ' The breadcrumbs run from the root (Sample, id 1) down to the folder itself.
        Assert.Contains("{""data"":[{""name"":""Sample"",""id"":1},{""name"":""Invoices"",""id"":2}]}", visitor.PostJson("FolderListingService.ashx/GetBreadCrumbs", "{""vdirName"":""WebLink"",""repoName"":""Sample"",""folderId"":2}").Body)
    End Sub

    <Fact>
    Public Sub FolderListingServiceGivesMetadataDocumentInfoAndExportRights()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim metadata As String = visitor.PostJson("FolderListingService.ashx/GetMetaData", "{""repoName"":""Sample"",""entryId"":10}").Body
        Assert.Contains("""templateName"":""Invoice""", metadata)
        Assert.Contains("{""name"":""Customer"",""values"":[""Acme Corporation""]", metadata)
        ' tagIds lists entry 10's tag ids, here the single tag 1.
        Assert.Contains("""tagIds"":[1]", metadata)
        ' Document 10 reports two pages and is not an electronic document.
        Assert.Contains("{""data"":{""pageCount"":2,""isEdoc"":false}}", visitor.PostJson("FolderListingService.ashx/GetDocumentInfo", "{""repoName"":""Sample"",""dId"":10}").Body)
        Assert.Contains("""hasExportRights"":true", visitor.PostJson("FolderListingService.ashx/GetExportRights", "{""repoName"":""Sample""}").Body)
        Assert.Contains("{""data"":[{""name"":""Customer request"",""id"":1},{""name"":""Audit"",""id"":2}]}", visitor.PostJson("FolderListingService.ashx/GetExportAuditReasonOptions", "{""repoName"":""Sample""}").Body)
    End Sub

    <Fact>
    Public Sub FolderListingServiceGivesOpenSettingsRootFolderQuickSearchAndRepositoryIds()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Assert.Contains("""openPdfInDocViewer"":", visitor.PostJson("FolderListingService.ashx/GetOpenSettings", "{""vdir"":""WebLink"",""repoName"":""Sample""}").Body)
        ' The root folder of Sample has id 1, the same folder that Browse.aspx?id=1 lists.
        Assert.Contains("{""data"":1}", visitor.PostJson("FolderListingService.ashx/GetRootFolderId", "{""repoName"":""Sample""}").Body)
        ' The query built for folder 2 contains the input and the folder's path. In the JSON, the
        ' path's single backslash is escaped as two backslashes, which the literal \\Invoices
        ' matches because Visual Basic strings do not escape backslashes.
        Dim query As String = visitor.PostJson("FolderListingService.ashx/GetQuickSearchQuery", "{""repoName"":""Sample"",""input"":""invoice"",""folderId"":2}").Body
        Assert.Contains("invoice", query)
        Assert.Contains("\\Invoices", query)
        ' Although it takes an empty JSON object, the answer names the signed-in repository and
        ' its database id as a query string fragment.
        Assert.Contains("{""data"":""dbid=0&repo=Sample""}", visitor.PostJson("FolderListingService.ashx/getRepoDBID", "{}").Body)
        ' The reverse lookup maps database id 0 to Sample.
        Assert.Contains("{""data"":""Sample""}", visitor.PostJson("FolderListingService.ashx/GetRepoNameByDbid", "{""dbid"":""0""}").Body)
    End Sub

    <Fact>
    Public Sub SharedServiceGivesTheWelcomePageInfoAndSettings()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' No custom title is configured here, so the welcome info carries the default title.
        Assert.Contains("""title"":""Welcome to WebLink""", visitor.PostJson("SharedService.ashx/GetWelcomePageInfo", "{""repoName"":""Sample""}").Body)
        Assert.Contains("{""data"":[""WebLink""]}", visitor.PostJson("SharedService.ashx/GetVirtualDirectoryNames2", "{}").Body)
        Assert.Contains("{""data"":[""SAMPLE"",""COPY""]}", visitor.PostJson("SharedService.ashx/GetWatermarkOptions", "{""repoName"":""Sample""}").Body)
        Assert.Contains("""ShowBrowseLink"":true", visitor.PostJson("SharedService.ashx/ShowLinks", "{""repoName"":""Sample""}").Body)
        Assert.Contains("{""data"":[{""id"":3,""name"":""Internal use""}]}", visitor.PostJson("SharedService.ashx/GetPrintAuditReasons", "{""repoName"":""Sample"",""feature"":""Print""}").Body)
    End Sub

    <Fact>
    Public Sub CustomizationServiceAndJavascriptStringsServeTheBrowseScreens()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' The main logo source may be any path, as long as it ends in .gif.
        Assert.Matches("\{""data"":""[^""]+\.gif""\}", visitor.PostJson("CustomizationService.ashx/GetMainLogoSrc", "{""repoName"":""Sample""}").Body)
        Dim strings As SiteResponse = visitor.PostJson("JavascriptStrings.ashx/GetAllStrings", "{}")
        Assert.Equal(200, strings.Status)
        ' The strings handler answers with script, not JSON: an object literal assigned to
        ' window.stringCollection, possibly after leading whitespace.
        Assert.StartsWith("window.stringCollection = {", strings.Body.TrimStart())
        Assert.Contains("""STR_BROWSE"":""Browse""", strings.Body)
    End Sub

    <Fact>
    Public Sub FolderListingServiceGivesTheColumnsToChooseFrom()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim info As SiteResponse = visitor.PostJson("FolderListingService.ashx/GetColumnInfo", "{""repoName"":""Sample""}")
        Assert.Equal(200, info.Status)
        ' The headers group the columns into common columns, records management, the Invoice
        ' template's fields, and fields belonging to no template, in that order.
        Assert.Contains("""colHeaders"":[""Common columns"",""Records management"",""Invoice"",""Unassigned fields""]", info.Body)
        ' The service's names for a column the column list knows by another name (CreatorAcctNm, Path, DocumentSize)
        ' show with its display name; a column it has no name for (Normalized) is left out.
        Assert.Contains("{""name"":""Creator"",""displayName"":""Creator""", info.Body)
        Assert.Contains("{""name"":""Path"",""displayName"":""Path""", info.Body)
        Assert.Contains("{""name"":""DocumentSize"",""displayName"":""Total document size""", info.Body)
        Assert.DoesNotContain("Normalized", info.Body)
        ' Records management columns such as LastReviewDate are listed with their display names.
        Assert.Contains("{""name"":""LastReviewDate"",""displayName"":""Last review date""", info.Body)
        ' Field columns carry an f_ prefix in their name but not in their displayName, and a space
        ' inside a field name is kept.
        Assert.Contains("{""name"":""f_Invoice Date"",""displayName"":""Invoice Date""", info.Body)
        Assert.Contains("{""name"":""f_Department"",""displayName"":""Department""", info.Body)
    End Sub
End Class
