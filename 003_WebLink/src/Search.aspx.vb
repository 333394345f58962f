Imports System.Web
Imports System.Web.UI
Imports Obnevio.RepositoryAccess
Imports Obnevio.RepositoryAccess.Extensions
Imports WebLinkControls
Imports WebLinkCommon.LFError
Imports WebLinkControls.GlobalUserSettings
Imports WebLinkControls.PageableList
Imports WebLinkControls.SearchResultsBrowser8
Imports WebLinkControls.SearchHelper
Imports Util.StringExtensions
Imports Util.ObnevioRepositoryExceptions
Imports WebLinkControls.WLConnectionManager
Imports WLConfigUtility

''' <summary>
''' Search page code-behind. Page_Load picks one of two result browsers and sets up the page. A
''' first load runs a search from the address or restores the cached one. Postback events then run
''' form searches, open hits and store sort choices.
''' </summary>
Public Class Search
    Inherits Connected

    ''' <summary>
    ''' Session key for the extra display columns of the last search, stored in DisplaySearchResults
    ''' and read back when a cached search is restored.
    ''' </summary>
    Public Shared ColumnsKey As String = "SearchColumns"

    ''' <summary>
    ''' Cookie that holds SortField or SortColumn and SortDirection, written by the Sorted handler
    ''' and read on first load.
    ''' </summary>
    Public Shared PrefsCookieName As String = "SearchPreferences"

#Region " Web Form Designer Generated Code "

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Every handler on this field is bound to whichever browser Page_Load assigns, so it must be
    ''' set before postback events fire. Events from the hidden browser are not handled.
    ''' </summary>
    Private WithEvents MySearchResultsBrowser As ISearchResultsBrowser


    ''' <summary>
    ''' If the connection or the search right check throws, the page returns with nothing set up,
    ''' and no later step in this method runs.
    ''' </summary>
    Protected Overrides Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            CheckConnection()
        Catch ex As Exception
            'Invalid WebLink connection, don't do anything else
            Return
        End Try

        Try
            If Not CheckSearchFeatureRight() Then
                Response.Redirect(GetHomePageUrl())
                Return
            End If
        Catch ex As Exception
            'Invalid WebLink connection, don't do anything else
            Return
        End Try

        ' Set the results browser to use, depending on the enabled property of the 'winning' browser
        If TheSearchResultsBrowserGrid.Enabled Then
            ' The grid browser wins whenever it is enabled, and the other one is hidden so only
            ' one renders.
            MySearchResultsBrowser = TheSearchResultsBrowserGrid
            TheSearchResultsBrowser.Visible = False
            ' The native viewer is used only when the user's setting does not say to open the file
            ' as a document.
            TheSearchResultsBrowserGrid.UseNativeViewerEdoc = Not GetOpenEdocAsDoc(m_Conn, Request)
            TheSearchResultsBrowserGrid.UseNativeViewerPdf = Not GetOpenPdfAsDoc(m_Conn, Request)
        Else
            MySearchResultsBrowser = TheSearchResultsBrowser
            TheSearchResultsBrowserGrid.Visible = False
        End If

        ' The context list is hidden on every request. It is shown again only by a hit selection
        ' or by the postback re-selection below.
        ContextListRow.Visible = False
        ErrorControl.Text = String.Empty

        ' Set the form's, browser's, and RSS feed's connection info here... 
        TheSearchForm.Connection = m_Conn
        MySearchResultsBrowser.Connection = m_Conn
        TheSearchRssLink.Connection = m_Conn

        ' Assign style sheet
        Me.Page.Header.Controls.Add(New LiteralControl(GetStyleSheetDeclaration()))
        AboutLink.HRef = Me.Page.ResolveUrl("~/About.aspx")

        'Script for the click event of the link that pops up the window. Attach Script
        SetUpAboutLinkScript(AboutLink)

        'Now that the page style is set to be absolute positioning, set the background the same as before.
        TheLeftPanel.Attributes("style") = "background-image: url(" & m_customizationHelper.GetLeftPaneBgSrc & ")"

        ' check for most recent search before handing the one the user just asked for
        Dim LastSearch As OpenSearch = m_Conn.OpenSearchCache.GetMostRecentSearch

        ' Links, labels, cookie preferences and the initial search are set up only on the first
        ' load.
        If (Page.IsPostBack = False) Then

            MySearchResultsBrowser.Visible = False
            NoSearchRunDiv.Visible = True

            NoResultsYet.InnerText = m_strings.GetString("STR_NO_RESULTS_YET_HEADING")
            NoResultsYetExplanation.InnerText = m_strings.GetString("STR_NO_RESULTS_YET_EXPLANATION")

            'Make sure we load the text values using the CoreStrings file.
            RunButton.Value = m_strings.GetString("STR_SEARCH")
            ResetButton.Value = m_strings.GetString("STR_RESET")
            PrefsLink.InnerText = m_strings.GetString("STR_MY_WEBLINK")
            AboutLink.InnerText = m_strings.GetString("STR_ABOUT")
            LogoffLink.InnerText = m_strings.GetString("STR_LOGOUT")

            If WLConnectionManager.AnonymousAcsAuth Then
                TopRightLinks.Attributes("Class") += " HideLogoff"
            End If

            Dim wlVd As WLVirtualDirectory = Nothing
            WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_Conn.Name)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), wlVd)
            ' If no virtual directory is found, wlVd stays Nothing and the preferences link stays
            ' visible.
            If Not IsNothing(wlVd) AndAlso Not wlVd.ShowPreferencesLink Then
                TopRightLinks.Attributes("Class") += " HidePreferences"
            End If

            ' paramText begins a new query ("?db=x") and currentParam extends one ("&db=x"),
            ' because Login.aspx already has its own query.
            Dim paramText As String = ""
            Dim currentParam As String = ""
            Dim theDb As String = GetSafeDbOrRepoParam()
            If Len(theDb) > 0 Then
                paramText = "?" & theDb
                currentParam = "&" & theDb
            End If

            PrefsLink.HRef = "MyWebLink.aspx" & paramText
            LogoffLink.HRef = "Login.aspx?showlogin=yes" & currentParam

            DirectCast(HelpLink, System.Web.UI.HtmlControls.HtmlContainerControl).InnerText = m_strings.GetString("STR_HELP")
            DirectCast(HelpLink, System.Web.UI.HtmlControls.HtmlAnchor).HRef = m_strings.GetString("SEARCH_HELP_TARGET")

            PoweredByText.InnerHtml = m_strings.GetString("STR_POWERED_BY_HTML")

            ' The search link can only be switched off here, never on. It stays on only in cloud
            ' mode or with the search right.
            NavigationControl.ShowSearch = NavigationControl.ShowSearch And (WLConnectionManager.CloudMode() Or m_Conn.Session.HasAllFeatureRights(FeatureRights.SearchRepository))
            'Make sure the quick search form is posted back to this page
            QuickSearch.PostBackUrl = "~/Search.aspx?" & GetSafeDbOrRepoParam()

            MySearchResultsBrowser.ChunkSize = ELECT_FILE_CHUNK

            ' Load prefs from cookie
            Dim prefs As HttpCookie = Request.Cookies(PrefsCookieName)
            ' A cookie that cannot be read is ignored, and the browser keeps its defaults.
            If Not IsNothing(prefs) Then
                Try
                    ' Set sort column or field
                    If Not IsNothing(prefs.Values("SortField")) Then
                        ' SortField takes priority, so SortColumn is used only when no field name
                        ' is stored.
                        MySearchResultsBrowser.DefaultSortField = prefs.Values("SortField")
                    ElseIf Not IsNothing(prefs.Values("SortColumn")) Then
                        MySearchResultsBrowser.DefaultSortColumn = prefs.Values("SortColumn")
                    End If

                    ' Set sort direction
                    If Not IsNothing(prefs.Values("SortDirection")) Then
                        MySearchResultsBrowser.DefaultSortDirection = prefs.Values("SortDirection")
                    End If
                Catch
                    ' don't give up if there is an error reading cookie... just ignore the preferences
                End Try
            End If

            ' If a query string is found, run the search and display the results
            If Not IsNothing(Request.QueryString("searchcommand")) Then
                If (m_Conn.Session.HasAllFeatureRights(FeatureRights.SearchRepository) Or WLConnectionManager.CloudMode()) Then

                    Try
                        Dim Search As Obnevio.RepositoryAccess.Search = CreateSearchObject(m_Conn.Session)
                        Dim QueryCommand As String = Request.QueryString("searchcommand")

                        ' An empty searchcommand runs nothing, and the no-results panel stays
                        ' visible.
                        If QueryCommand.Length > 0 Then
                            Try
                                Search.Command = QueryCommand
                                Search.BeginRun(True)
                                DisplaySearchResults(Search, New ArrayList)
                                MySearchResultsBrowser.AllowImageEnable = True
                            Catch ObnevioException As ObnevioRepositoryException
                                ' The message is escaped because it sits inside a double-quoted
                                ' script string.
                                Dim ErrorMessage As String = GetLocalizedMessage(ObnevioException, m_strings).JSEscape
                                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Search), "Error", "setTimeout(function() { alert(""" & ErrorMessage & " ""); }, 100);", True)
                            Catch Exception As Exception
                                Dim ErrorMessage As String = Exception.Message.JSEscape
                                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Search), "Error", "setTimeout(function() { alert(""" & ErrorMessage & " ""); }, 100);", True)
                            End Try
                        End If

                    Catch Exception As ObnevioRepositoryException
                        AddErrorBox(Exception.Message)
                    End Try

                End If

            ElseIf Not IsNothing(LastSearch) Then

                ' If there's a search in the cache, prepopulate the results browser
                MySearchResultsBrowser.Search = LastSearch.Search
                MySearchResultsBrowser.Visible = True
                NoSearchRunDiv.Visible = False
                Dim StartIndex As Integer = LastSearch.StartIndex

                If Not IsNothing(Session(ColumnsKey)) Then
                    MySearchResultsBrowser.Columns = GetDisplayColumns(CType(Session(ColumnsKey), ArrayList))
                End If

                If Not IsNothing(StartIndex) Then
                    MySearchResultsBrowser.StartIndex = StartIndex
                End If

                ' Restores the selected hit so its context documents show again.
                If Not IsNothing(LastSearch.ContextDocument) AndAlso LastSearch.ContextDocument > 0 Then
                    MySearchResultsBrowser.SelectChildHits(LastSearch.ContextDocument)
                End If

            End If

            'Set up for search within a folder if there is no cached search results.
            If (Not IsNothing(m_Conn.OpenFolderId)) AndAlso (m_Conn.OpenFolderId > 0) Then
                ' Folder 1 is searched as the root path "\". This setup runs on every first load,
                ' whether or not a search was restored.
                Select Case m_Conn.OpenFolderId
                    Case 1
                        TheSearchForm.WithinFolderPath = "\"
                    Case Else
                        Dim clickedFolder As FolderInfo = Nothing

                        Try
                            clickedFolder = DirectCast(m_Conn.OpenEntries.GetEntry(m_Conn.OpenFolderId, OpenOption.CheckOutImportImage, ShortcutOption.LinkedEntry), FolderInfo)
                            TheSearchForm.WithinFolderPath = clickedFolder.Path
                        Catch ex As ObnevioRepositoryException
                            TheSearchForm.WithinFolderPath = "\"
                            ' An error whose low 16 bits are 9013 falls back to the root without
                            ' an alert. Every other error is shown.
                            If (ex.ErrorCode And &HFFFF) <> 9013 Then
                                Me.Controls.Add(New LiteralControl("<script language=javascript>alert(""" & ex.Message.JSEscape & """);</script>"))
                            End If
                        End Try
                End Select
            End If
        ElseIf TheSearchResultsBrowserGrid.Enabled AndAlso LastSearch IsNot Nothing AndAlso LastSearch.ContextDocument > 0 Then
            ' Select the context documents for the winning results browser if the page is a postback
            ContextListRow.Visible = False
            ' A failure to re-select leaves the context list hidden.
            Try
                MySearchResultsBrowser.SelectChildHits(LastSearch.ContextDocument)
                ContextListRow.Visible = True
            Catch ex As Exception
                ' nothing to do if the context documents can't be selected
            End Try
        End If

        ' If search results are displayed, then set the RSS link command to the current one
        If MySearchResultsBrowser.Visible And TheSearchRssLink.Command = "" And Not MySearchResultsBrowser.Search Is Nothing Then
            ' This only fills a command that is still empty, so a command set by
            ' DisplaySearchResults is kept.
            TheSearchRssLink.Command = MySearchResultsBrowser.Search.Command
        End If

        ' make sure no old script is firing off
        errScript.Text = "<script></script>"

    End Sub

    ''' <summary>
    ''' The message is escaped for a single-quoted script string. ErrorControl is cleared in
    ''' Page_Load, so only the last error set in a request is shown.
    ''' </summary>
    Protected Sub AddErrorBox(ByRef errMsg As String)
        Dim errScriptStr As String

        Dim d As String = String.Format("setTimeout({0},500)", "function() { alert('" & errMsg.JSEscape & "'); }")
        errScriptStr = String.Format("<script>{0}</script>", d)
        ErrorControl.Text = errScriptStr

    End Sub

    ''' <summary>
    ''' Returns True when there is no session or in cloud mode. Otherwise it returns True only if
    ''' the user has the search right.
    ''' </summary>
    Protected Function CheckSearchFeatureRight() As Boolean
        'Check if user has the right to search with when it is not cloud mode.
        If (Not IsNothing(m_Conn.Session)) AndAlso (Not m_Conn.Session.HasAllFeatureRights(FeatureRights.SearchRepository) And Not WLConnectionManager.CloudMode()) Then
            Return False
        End If

        Return True
    End Function

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' jQuery is needed by the focus script that OnPreRender registers.
        Me.Page.ClientScript.RegisterClientScriptInclude("jQuery", Me.Page.ClientScript.GetWebResourceUrl(GetType(WebLinkControls.SearchResultsBrowser8), "WebLinkControls.javascript.resources.jQuery.res.js"))
    End Sub

    ''' <summary>
    ''' Handle the quick search that a user can do on the masthead of every page.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        ' This runs after the postback events.
        MyBase.OnPreRender(e)
        Me.EnsureChildControls()

        'Check if the page post back is due to ask toolbar search submit or quick search button click or triggered by in the page control clicks.
        Dim postEventSource As String = Me.Page.Request.Params(Me.postEventSourceID)
        ' An empty event target means an ordinary form submit or a first GET rather than a control
        ' postback. On a first GET searchBox is empty, so the quick search term is cleared.
        If String.IsNullOrEmpty(postEventSource) Then
            Dim oSearchTerm As String = Request.Form.Get("searchBox")
            Dim oHiddenSelectedIndex As String = Request.Form.Get("searchLoc")
            Dim oCurrentFolder As String = Request.Form.Get("searchFolderID")

            If String.IsNullOrEmpty(oSearchTerm) Then
                'A request to clear the search,has come.Let's clear the search box and search results browser.
                QuickSearch.SearchTerm = String.Empty
            Else
                QuickSearch.SearchTerm = oSearchTerm
            End If

            'Since search box is now on every page instead of only on field list pages and edoc pages, we want to make sure that
            'when a quick search is initiated from the current page, we still use the default values.
            If IsNothing(Request.Url) = False AndAlso IsNothing(Request.UrlReferrer) = False AndAlso String.Equals(Request.Url.AbsolutePath, Request.UrlReferrer.AbsolutePath) Then
                ' A submit from this same page uses the default location index 1 and folder 1, not
                ' the posted values.
                QuickSearch.HiddenSelectedIndex = 1
                QuickSearch.CurrentFolder = 1
            Else
                If Not (IsNothing(oHiddenSelectedIndex) Or (TypeOf oHiddenSelectedIndex Is String AndAlso String.IsNullOrEmpty(oHiddenSelectedIndex))) Then
                    ' Posted values must parse as integers, because CInt is outside any Try.
                    QuickSearch.HiddenSelectedIndex = CInt(oHiddenSelectedIndex)
                End If
                If Not (IsNothing(oCurrentFolder) Or (TypeOf oCurrentFolder Is String AndAlso String.IsNullOrEmpty(oCurrentFolder))) Then
                    QuickSearch.CurrentFolder = CInt(oCurrentFolder)
                End If
            End If

            If String.IsNullOrEmpty(QuickSearch.SearchTerm) = False Then
                'Get the search term on the page.
                Try
                    ' Only repository errors are caught here.
                    Dim searchResults As Obnevio.RepositoryAccess.Search = DocBrowserSearch.RunSearch(m_strings, QuickSearch.SearchTerm, QuickSearch.HiddenSelectedIndex, m_Conn, QuickSearch.CurrentFolder, QuickSearch.AllowPartialMatches)
                    DisplaySearchResults(searchResults, New ArrayList())
                Catch ex As ObnevioRepositoryException
                    AddErrorBox(GetLocalizedMessage(ex, m_strings))
                End Try
            End If

            'Find the control that was previously in focus and set the focus on it.
        Else
            Try
                ' The event target is the unique ID of the control that posted back. Focus is put
                ' back on it after the page loads.
                Dim ctlInFocus = Page.FindControl(postEventSource)
                If Not IsNothing(ctlInFocus) Then
                    Page.ClientScript.RegisterStartupScript(GetType(Search), "Search", "setTimeout(function() { try { $('#" + ctlInFocus.ClientID + "').focus(); } catch (e) {} }, 0);", True)
                End If
            Catch ex As Exception
                'Do nothing if the control can't be found or is in focus.
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The user's selected columns come first, then each additional column not already present. For
    ''' example, selected [A, B] plus additional [B, C] gives [A, B, C].
    ''' </summary>
    Private Function GetDisplayColumns(ByVal AdditionalColumns As ArrayList) As ArrayList
        ' This literal matches the value of ColumnsKey.
        Dim Result As ArrayList = ColumnSelect8.GetSelectedColumns(Me.Page, m_Conn, "SearchColumns", Nothing)

        For Each SystemColumn As Object In AdditionalColumns
            If Not Result.Contains(SystemColumn) Then
                Result.Add(SystemColumn)
            End If
        Next

        Return Result
    End Function

    ' DisplaySearchResults
    '
    ' Display the documents found by the search in the search results browser

    Private Sub DisplaySearchResults(ByVal Search As Obnevio.RepositoryAccess.Search, ByVal AdditionalColumns As ArrayList)
        MySearchResultsBrowser.Visible = True
        NoSearchRunDiv.Visible = False

        Dim ExistingSearch As OpenSearch = m_Conn.OpenSearchCache.GetMostRecentSearch

        If Not IsNothing(ExistingSearch) AndAlso Not IsNothing(Search) Then
            ' In case the search in the cache is different from the current one, remove all subvolumes from the browser.
            If ExistingSearch.Search.SearchUuid <> Search.SearchUuid Then
                Try
                    MySearchResultsBrowser.Search = Nothing
                    m_Conn.OpenSearchCache.CleanUp(ExistingSearch)
                Catch ex As Exception
                End Try
            End If
        End If

        ' Columns are set before the search is assigned.
        MySearchResultsBrowser.Columns = GetDisplayColumns(AdditionalColumns)

        Try
            ' display the search results in the results viewer
            MySearchResultsBrowser.Search = Search
            TheSearchRssLink.Command = Search.Command
            ' Document 0 resets the context list for the new search.
            TheContextList.SetDocumentID(0, Search)
        Catch ex As ObnevioRepositoryException
            AddErrorBox(GetLocalizedMessage(ex, m_strings))
        Catch ex As Exception
            ' A search the form could not run arrives as Nothing, and the form has already alerted why.
        End Try

        ' Only the additional columns are stored. They are merged with the selected columns again
        ' when the search is restored.
        Session(ColumnsKey) = AdditionalColumns

    End Sub

    ' RunButton_ServerClick
    '
    ' Run the search the user entered
    ' If search failed, display error

    Private Sub RunButton_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RunButton.ServerClick
        If TheSearchForm.AllowSearchToRun Then
            DisplaySearchResults(TheSearchForm.Run(), TheSearchForm.GetAdditionalDisplayColumns())
        Else
            ' This runs after Page_Load has reset errScript, so the alert is not cleared.
            errScript.Text = "<script>alert('" & TheSearchForm.AllowSearchErrMsg.JSEscape & "');</script>"
        End If
    End Sub

    ' TheSearchResultsBrowser_SelectedEntry
    '
    ' When the user clicks on a 'business object' or a folder, display it

    Private Sub TheSearchResultsBrowser_SelectedEntry(ByVal sender As Object, ByVal args As SelectedEntryEventArgs) Handles MySearchResultsBrowser.SelectedEntry
        'Abstract out the connection check, so we treat the eDoc and document the same way.
        If args.SelectedEntryType = CType(-2, EntryType) Then

            ' Entry type -2 is opened as a document, using the target ID when it is nonzero.
            Dim ID As Integer = args.SelectedEntryID
            If args.TargetEntryID <> 0 Then
                'The redirect ID is already defined on the event args no need to query it from the UI component.
                ID = args.TargetEntryID
            End If

            Try
                ' The entry is fetched only so that repository errors surface before the redirect.
                Dim SelectedDocument As DocumentInfo = CType(m_Conn.OpenEntries.GetEntry(ID, OpenOption.CheckOutImportImage, ShortcutOption.LinkedEntry), DocumentInfo)
                Response.Redirect("DocView.aspx?id=" & ID & "&searchhandle=" & MySearchResultsBrowser.SearchHandle & "&" & GetSafeDbOrRepoParam() + If(String.IsNullOrEmpty(GetSafePreviewParam()), "", "&" + GetSafePreviewParam()))

            Catch ex As ObnevioRepositoryException
                ' After a disconnect the login page is given a destination without the search
                ' handle.
                If IsDisconnected(ex) Then

                    'Preserve where you were trying to go
                    Server.Transfer("Login.aspx?dest=" & System.Uri.EscapeDataString("DocView.aspx?id=" & ID & "&" & GetSafeDbOrRepoParam() + If(String.IsNullOrEmpty(GetSafePreviewParam()), "", "&" + GetSafePreviewParam())))
                Else
                    MySearchResultsBrowser.ShowError(args.SelectedEntryID, ex.Message)
                End If
            Catch ex As Exception
                'General error
                MySearchResultsBrowser.ShowError(args.SelectedEntryID, ex.Message)
            End Try
            ' show folder contents
        ElseIf args.SelectedEntryType = EntryType.Folder Then

            ' use target id, not selected id for shortcuts
            Dim ID As Integer
            ' The target is used only when it is set and differs from the selected ID.
            If ((args.TargetEntryID <> 0) And (args.TargetEntryID <> args.SelectedEntryID)) Then
                'The redirect ID is already defined on the event args no need to query it from the UI component.
                ID = args.TargetEntryID
            Else
                ID = args.SelectedEntryID
            End If

            Response.Redirect("Browse.aspx?id=" & ID & "&" & GetSafeDbOrRepoParam() + If(String.IsNullOrEmpty(GetSafePreviewParam()), "", "&" + GetSafePreviewParam()))

        End If
    End Sub

    ' TheSearchResultsBrowser_SelectedHit
    '
    ' When the user clicks on a text hit, display the 'business object'

    Private Sub TheSearchResultsBrowser_SelectedHit(ByVal sender As Object, ByVal args As SelectedEntryEventArgs) Handles MySearchResultsBrowser.SelectedHits
        Dim LastSearch As OpenSearch = m_Conn.OpenSearchCache.GetMostRecentSearch

        If IsNothing(LastSearch) OrElse IsNothing(LastSearch.Search) Then
            'The search is no longer valid.
            Me.Page.Controls.Add(New LiteralControl("<script language=javascript>alert('" & m_strings.GetString("STR_SEARCH_TIMED_OUT") & "');</script>"))
            Return
        End If

        ' This listing index is what Page_Load passes to SelectChildHits when it restores the
        ' page.
        LastSearch.ContextDocument = args.ListingIndex

        ContextListRow.Visible = True

        'F#<BT15580>:Only populate the context list when it is visible.
        If TheContextList.Visible Then
            TheContextList.SetDocumentID(args.SelectedEntryID, LastSearch.Search)
        End If
    End Sub

    ' TheSearchResultsBrowser_StartIndexChanged
    '
    ' Remember the start index of the results browser so we can restore it

    Private Sub TheSearchResultsBrowser_StartIndexChanged(ByVal sender As Object, ByVal args As System.EventArgs) Handles MySearchResultsBrowser.StartIndexChanged
        Dim LastSearch As OpenSearch = m_Conn.OpenSearchCache.GetMostRecentSearch

        If Not IsNothing(LastSearch) Then
            ' This start index is restored on the next first load.
            LastSearch.StartIndex = MySearchResultsBrowser.StartIndex
            ' remember which hit was selected in case user tries to open it
            If TheSearchResultsBrowserGrid.Enabled Then
                ContextListRow.Visible = False
            Else
                LastSearch.ContextDocument = MySearchResultsBrowser.SelectedRowIndex
            End If
        End If
    End Sub

    ' TheContextList_SelectedHit
    '
    ' Display the document view

    Private Sub TheContextList_SelectedHit(ByVal sender As Object, ByVal args As SelectedHitEventArgs) Handles TheContextList.SelectedHit
        Dim validDbid As String
        ' Only a DBID present in the query string is validated and passed on.
        validDbid = Request.QueryString("DBID")
        If Len(validDbid) > 0 Then
            validDbid = "&dbid=" & GetValidDbid(validDbid)
        End If
        Response.Redirect("DocView.aspx?id=" & args.SelectedEntryID & "&searchhandle=" & MySearchResultsBrowser.SearchHandle & "&page=" & args.SelectedPageNumber & "&hitoffset=" & args.SelectedHitOffset & validDbid)
    End Sub

    ''' <summary>
    ''' The destination is escaped because it contains "?" and "&amp;". Server.Transfer keeps the
    ''' browser's URL unchanged.
    ''' </summary>
    Private Sub RedirectToLogin()
        'Preserve where you were trying to go. (Default.aspx -> Browse.Aspx)
        'Window.open to Check Out dialog will return back to this page after the value is saved.
        Server.Transfer("Login.aspx?dest=" & System.Uri.EscapeDataString("Search.aspx?" & GetSafeDbOrRepoParam()))
    End Sub

    Private Sub TheSearchForm_Disconnected(ByVal sender As Object, ByVal args As EventArgs) Handles TheSearchForm.Disconnected
        RedirectToLogin()
    End Sub

    Private Sub TheSearchResultBrowser_Disconnected(ByVal sender As Object, ByVal args As EventArgs) Handles MySearchResultsBrowser.Disconnected
        RedirectToLogin()
    End Sub

    Private Sub TheContextList_Disconnected(ByVal sender As Object, ByVal args As EventArgs) Handles TheContextList.Disconnected
        RedirectToLogin()
    End Sub

    ''' <summary>
    ''' ResetButton_ServerClick
    ''' Reset the search form
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ResetButton_ServerClick(sender As Object, e As System.EventArgs) Handles ResetButton.ServerClick
        TheSearchForm.Reset()
    End Sub

    ''' <summary>
    ''' TheSearchResultsBrowser_Sorted
    ''' Called when the search results browser is sorted. Save the new sort order(s) to a cookie.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TheSearchResultsBrowser_Sorted(sender As Object, e As SortEventArgs) Handles MySearchResultsBrowser.Sorted

        ' The column index and the direction are stored as integers and read back on first load.
        If e.SortField.Length > 0 Then
            SetCookie(PrefsCookieName, "SortField", e.SortField)
        Else
            SetCookie(PrefsCookieName, "SortColumn", CType(e.SortColumn, Integer))
        End If

        SetCookie(PrefsCookieName, "SortDirection", CType(e.EntrySortDirection, Integer))

    End Sub

End Class
