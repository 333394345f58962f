' Hosts a custom search form and a results browser, and turns selections in the results into
' navigation. Page_Load checks the search right and picks the grid or the list browser depending
' on whether the grid is enabled, hiding the other. It hands the connection to the search control,
' the browser and the RSS link, and on the first request it also fills link texts and targets.
' When the search control raises OnSearchStart, SearchStarted applies the chosen sort, shows the
' browser and points the RSS link at the search command. The form's name and description are read
' lazily from its compiled XML file and cached in ViewState.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Obnevio.RepositoryAccess
Imports WLConfigUtility
Imports System.Xml
Imports WebLinkControls
Imports Util

Partial Public Class CustomSearch9
    Inherits Connected

    ''' <summary>
    ''' Declared with the interface type and WithEvents so the SelectedEntry handler below follows
    ''' whichever browser control Page_Load assigns.
    ''' </summary>
    Private WithEvents MySearchResultsBrowser As ISearchResultsBrowser

    Protected Overrides Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If m_Conn.Session.HasAllFeatureRights(FeatureRights.SearchRepository) = False And WLConnectionManager.CloudMode = False Then
            Response.Redirect(GetHomePageUrl())
            Exit Sub
        End If
        If TheSearchResultsBrowserGrid.Enabled = True Then
            MySearchResultsBrowser = TheSearchResultsBrowserGrid
            SearchResults.Visible = False
        Else
            MySearchResultsBrowser = SearchResults
            TheSearchResultsBrowserGrid.Visible = False
        End If

        CustomSearch.Connection = m_Conn
        MySearchResultsBrowser.Connection = m_Conn
        TheSearchRssLink.Connection = m_Conn

        ' This sits outside the IsPostBack block, so the stylesheet literal is added on every
        ' request, postbacks included.
        Page.Header.Controls.Add(New LiteralControl(GetStyleSheetDeclaration()))

        AboutLink.HRef = Page.ResolveUrl("~/About.aspx")
        SetUpAboutLinkScript(AboutLink)

        If Page.IsPostBack = False Then
            MySearchResultsBrowser.Columns = ColumnSelect8.GetSelectedColumns(Page, m_Conn, "SearchColumns", Nothing)
            MySearchResultsBrowser.Visible = False


            PrefsLink.InnerText = m_strings.GetString("STR_MY_WEBLINK")
            AboutLink.InnerText = m_strings.GetString("STR_ABOUT")
            LogoffLink.InnerText = m_strings.GetString("STR_LOGOUT")
            If WLConnectionManager.AnonymousAcsAuth = True Then
                ' Appends a class token, so a value of "links" becomes "links HideLogoff".
                TopRightLinks.Attributes.Item("Class") = TopRightLinks.Attributes.Item("Class") & " HideLogoff"
            End If
            Dim wlVDir As WLVirtualDirectory = Nothing
            Call WLConfigUtility.WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_Conn.Name)).TryGetWLVirtualDirectory(WLConfigUtility.WLConfigHelper.GetVirtualDirectoryName(), wlVDir)
            ' If no virtual directory is found, wlVDir stays Nothing and the preferences link
            ' keeps its default visibility.
            If Not IsNothing(wlVDir) Then
                If Not wlVDir.ShowPreferencesLink Then
                    TopRightLinks.Attributes.Item("Class") = TopRightLinks.Attributes.Item("Class") & " HidePreferences"
                End If
            End If

            Dim extraParam As String = ""
            Dim extraHttpGetParam As String = ""
            Dim dbOrRepoParam As String = GetSafeDbOrRepoParam()

            ' One parameter feeds two URL shapes: for a non-empty value p, MyWebLink.aspx gets
            ' "?p" while Login.aspx, which already carries showlogin=yes, gets "&p".
            If Len(dbOrRepoParam) > 0 Then
                extraParam = "?" + dbOrRepoParam
                extraHttpGetParam = "&" + dbOrRepoParam
            End If

            PrefsLink.HRef = "MyWebLink.aspx" & extraParam
            LogoffLink.HRef = "Login.aspx?showlogin=yes" & extraHttpGetParam
            HelpLink.InnerText = m_strings.GetString("STR_HELP")
            PoweredByText.InnerHtml = m_strings.GetString("STR_POWERED_BY_HTML")
        End If

        SearchResultsDiv.Visible = MySearchResultsBrowser.Visible

        ' This must be set before the title line below, because reading the SearchName property
        ' may call LoadInformationFromSearchForm, which locates the form file by
        ' CustomSearch.SearchName.
        CustomSearch.SearchName = Request("SearchName")

        Me.Page.Title = String.Format("{0} - {1}", SearchName, m_strings.GetString("STR_OBNEVIO_WEBLINK"))

        If String.IsNullOrEmpty(SearchDescription) Then
            SearchDescriptionDiv.Visible = False
        Else
            SearchDescriptionDiv.Visible = True
            SearchDescriptionDiv.InnerText = SearchDescription
        End If

        ' On postbacks where the browser already holds a search but the RSS link has no command,
        ' the link takes that search's command.
        If (MySearchResultsBrowser.Visible = True) And (Me.TheSearchRssLink.Command = "") And (Not (MySearchResultsBrowser.Search Is Nothing)) Then
            Me.TheSearchRssLink.Command = MySearchResultsBrowser.Search.Command
        End If
    End Sub

    Protected Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        Controls.Add(New LiteralControl("Click"))
    End Sub

    Protected Sub SearchStarted(ByVal sender As Object, ByVal e As SearchEventArgs) Handles CustomSearch.OnSearchStart
        Dim SortField As SortSelector = Me.CustomSearch.SortSelector
        If Not IsNothing(SortField) Then
            Dim iSysCol As Integer
            Dim sSortValue = SortField.Value
            ' Sort values prefixed with f name a field, so "fAmount" sorts by field Amount.
            ' Otherwise the value is parsed as a SystemColumn number, and a value that is not a
            ' number only clears the field sort.
            If sSortValue.StartsWith("f") Then   'special case sort by FieldName
                MySearchResultsBrowser.DefaultSortField = sSortValue.Substring(1)
            Else
                MySearchResultsBrowser.DefaultSortField = Nothing
                If Integer.TryParse(sSortValue, iSysCol) Then
                    MySearchResultsBrowser.DefaultSortColumn = CType(iSysCol, SystemColumn)
                End If
            End If
        End If
        MySearchResultsBrowser.Visible = True
        SearchResultsDiv.Visible = True

        MySearchResultsBrowser.Search = e.Search
        MySearchResultsBrowser.Summary = e.Summary

        Me.TheSearchRssLink.Command = e.Search.Command
    End Sub

    ''' <summary>
    ''' Builds a CustomizationHelper for the repository's account and finds the compiled form file
    ''' by repository and search name. It reads the Name and Description attributes of
    ''' /Weblink.SearchForm/SearchForm into ViewState, and if that node is absent, ViewState is left
    ''' unchanged.
    ''' </summary>
    Protected Sub LoadInformationFromSearchForm()
        Dim repoName As String = m_Conn.Name
        Dim accountId As String = WLConnectionManager.GetAccountId(repoName)
        Dim customizationHelper As New CustomizationHelper(accountId, WLConfigHelper.UseWebStorage, "")
        Dim strCompiledSearchFormFile As String = customizationHelper.GetSearchFormsCompiledFile(CustomSearch.RepositoryName, CustomSearch.SearchName)
        Dim searchFormConfigFile As New XmlDocument()
        searchFormConfigFile.Load(strCompiledSearchFormFile)

        Dim searchFormNode As XmlNode = searchFormConfigFile.SelectSingleNode("/Weblink.SearchForm/SearchForm")
        If Not IsNothing(searchFormNode) Then
            Me.ViewState("SearchName") = XmlConfigHelper.GetAttributeValue(searchFormNode, "Name")
            Me.ViewState("SearchDescription") = XmlConfigHelper.GetAttributeValue(searchFormNode, "Description")
        End If

    End Sub

    Protected ReadOnly Property SearchName As String
        Get
            ' An empty or missing cached value triggers a reload, so a form with no Name attribute
            ' is re-read on every access; SearchDescription behaves the same way.
            If String.IsNullOrEmpty(CStr(Me.ViewState.Item("SearchName"))) Then
                LoadInformationFromSearchForm()
            End If
            Return CStr(Me.ViewState.Item("SearchName"))
        End Get
    End Property

    Protected ReadOnly Property SearchDescription As String
        Get
            If String.IsNullOrEmpty(CStr(Me.ViewState.Item("SearchDescription"))) Then
                LoadInformationFromSearchForm()
            End If
            Return CStr(Me.ViewState.Item("SearchDescription"))
        End Get
    End Property


    Private Sub TheSearchResultsBrowser_SelectedEntry(ByVal sender As Object, ByVal args As SelectedEntryEventArgs) Handles MySearchResultsBrowser.SelectedEntry
        If args.SelectedEntryType = Obnevio.RepositoryAccess.EntryType.Document Then
            Dim entryId As Integer = args.SelectedEntryID
            ' A nonzero TargetEntryID replaces the selected id, so the document opened is the
            ' target rather than the selected entry.
            If (args.TargetEntryID <> 0) Then
                entryId = args.TargetEntryID
            End If

            Dim dbid = Request.QueryString("DBID")
            If Len(dbid) > 0 Then
                dbid = "&dbid=" + dbid.GetValidDbid()
            End If

            Try
                ' The entry is opened before redirecting so that an open failure is reported on
                ' the result row through ShowError, keyed by the selected id, instead of after
                ' navigation.
                Dim entry As DocumentInfo = DirectCast(m_Conn.OpenEntries.GetEntry(entryId, OpenOption.CheckOutOrOpen, ShortcutOption.AutoResolve), DocumentInfo)
                Response.Redirect("DocView.aspx?id=" & entryId & "&searchhandle=" + MySearchResultsBrowser.SearchHandle + dbid)
            Catch ex As ObnevioRepositoryException
                MySearchResultsBrowser.ShowError(CStr(args.SelectedEntryID), ex.Message)
            Catch ex As Exception
                MySearchResultsBrowser.ShowError(CStr(args.SelectedEntryID), ex.Message)
            End Try
        ElseIf args.SelectedEntryType = Obnevio.RepositoryAccess.EntryType.Folder Then
            Dim id As Integer
            ' For folders the target is used only when it is nonzero and differs from the selected
            ' id; otherwise the selected id is browsed.
            If (args.TargetEntryID <> 0) And (args.TargetEntryID <> args.SelectedEntryID) Then
                id = args.TargetEntryID
            Else
                id = args.SelectedEntryID
            End If
            Response.Redirect("Browse.aspx?id=" & id & "&" & GetSafeDbOrRepoParam())
        End If
    End Sub

End Class
