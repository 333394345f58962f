' Builds the folder browsing page: it binds the shared repository connection to its child
' controls, works out which folder to show, and configures the document browser, metadata,
' breadcrumb, RSS link and search box for that folder. Page_Load sets up links, scripts and the
' starting folder on the first request only, going through SetBrowserStartID, which also records
' the folder in m_Conn.OpenFolderId. Later clicks on entries or breadcrumbs call SetBrowserStartID
' again or redirect to the document viewer. Page_PreRender then reads OpenFolderId back to load
' the column and sort preferences, after every event handler has had a chance to change the
' folder. Sort choices are saved to a cookie and restored on later requests.
Imports System.Web
Imports System.Web.UI
Imports Obnevio.RepositoryAccess
Imports WLConfigUtility
Imports WebLinkControls
Imports WebLinkCommon
Imports WebLinkControls.Media

Public Class Browse9
    Inherits WebLink.Connected

    ''' <summary>
    ''' Fields bound to the server controls in the page markup; WithEvents is what lets the Handles
    ''' clauses further down subscribe to their events.
    ''' </summary>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents TheFolderRssLink As Global.WebLinkControls.FolderRssLink
    Protected WithEvents DocBrowseSearch As Global.WebLinkControls.DocBrowserSearch
    Protected WithEvents TopRightLinks As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PrefsLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents HelpLink As Global.WebLinkControls.HelpLink
    Protected WithEvents AboutLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents LogoffLink As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents NavigationControl As Global.WebLinkControls.NavigationControl
    Protected WithEvents FolderBreadcrumbNavigation As Global.WebLinkControls.BreadcrumbNavigation8
    Protected WithEvents TheFolderMetadata As Global.WebLinkControls.FolderMetadata
    Protected WithEvents TheDocumentBrowser As Global.WebLinkControls.DocumentBrowser
    Protected WithEvents PoweredByText As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ErrorScript As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents ResizeBreadcrumbScript As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents ActivateTooltipsScript As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents mediaDisplay As Global.WebLinkControls.MediaDisplay
    Protected WithEvents CrawlerPreRender As Global.WebLinkControls.CrawlerPreRender

    ''' <summary>
    ''' Name of the cookie that holds the sort preferences. TheDocumentBrowser_Sorted writes it and
    ''' SetFolderColumns reads it.
    ''' </summary>
    Public Shared PrefsCookieName As String = "BrowsePreferences"

#Disable Warning IDE0044 ' Add readonly modifier
    Private designerPlaceholderDeclaration As System.Object
#Enable Warning IDE0044 ' Add readonly modifier

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs on every request. The connection binding, scripts and viewer flags are applied each
    ''' time, while link text, URLs and the starting folder are set only on the first, non-postback
    ''' request.
    ''' </summary>
    Protected Overrides Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' If the connection check throws, the page does no further setup at all, so none of
            ' the controls below receive a connection.
            CheckConnection()
        Catch ex As Exception
            Return
        End Try
        Try
            ' Every data-bound control shares the page's single connection; this has to happen
            ' before SetBrowserStartID or any other call that makes the controls touch the
            ' repository.
            TheFolderMetadata.Connection = m_Conn
            TheDocumentBrowser.Connection = m_Conn
            FolderBreadcrumbNavigation.Connection = m_Conn
            TheFolderRssLink.Connection = m_Conn
            'initialize stylesheet
            Page.Header.Controls.Add(New LiteralControl(GetStyleSheetDeclaration()))

            AboutLink.HRef = Page.ResolveUrl("~/About.aspx")
            SetUpAboutLinkScript(AboutLink)
            ErrorScript.Text = String.Empty

            ' Register jQuery and bootstrap
            Page.ClientScript.RegisterClientScriptInclude("jQuery", Page.ClientScript.GetWebResourceUrl(TheDocumentBrowser.GetType, "WebLinkControls.javascript.resources.jQuery.res.js"))
            ' Tether is registered between jQuery and bootstrap, and bootstrap supplies the
            ' popover and tooltip calls run by ActivateTooltipsScript. Because each include has a
            ' key, registering the same key again adds no second script tag.
            Page.ClientScript.RegisterClientScriptInclude("tether", Page.ClientScript.GetWebResourceUrl(TheDocumentBrowser.GetType, "WebLinkControls.javascript.resources.tether.res.js"))
            Page.ClientScript.RegisterClientScriptInclude("bootstrap", Page.ClientScript.GetWebResourceUrl(TheDocumentBrowser.GetType, "WebLinkControls.javascript.resources.bootstrap.res.js"))

            ' The native viewer flags are the inverse of the user's "open as document" settings,
            ' so turning that setting on disables the native viewer for that file type.
            TheDocumentBrowser.UseNativeViewerEdoc = Not GlobalUserSettings.GetOpenEdocAsDoc(m_Conn, Request)
            TheDocumentBrowser.UseNativeViewerPdf = Not GlobalUserSettings.GetOpenPdfAsDoc(m_Conn, Request)

            ' Work inside this block runs only on the first request. Postbacks rely on state the
            ' controls keep themselves and on the event handlers below.
            If Not IsPostBack Then

                PrefsLink.InnerText = m_strings.GetString("STR_MY_WEBLINK")
                AboutLink.InnerText = m_strings.GetString("STR_ABOUT")
                LogoffLink.InnerText = m_strings.GetString("STR_LOGOUT")
                If (WLConnectionManager.AnonymousAcsAuth) Then
                    ' Anonymous authentication adds the HideLogoff class to the top-right links
                    ' container rather than removing the logoff link from the page.
                    TopRightLinks.Attributes("Class") += " HideLogoff"
                End If
                TheDocumentBrowser.ChunkSize = ELECT_FILE_CHUNK
                GetCurrentDBID()
                Dim dbid As Integer = -1

                ' Settings are looked up by the account that owns the connection. If the current
                ' virtual directory is not found, virtualDirectory stays Nothing, and the
                ' preferences link and latest-version settings keep their defaults.
                Dim configuration As WLConfigHelper = WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_Conn.Name))
                Dim virtualDirectory As WLVirtualDirectory = Nothing
                configuration.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), virtualDirectory)
                If Not IsNothing(virtualDirectory) Then
                    If Not virtualDirectory.ShowPreferencesLink Then
                        TopRightLinks.Attributes("Class") += " HidePreferences"
                    End If

                    ' The DBID is chosen in this order: the connection's own DBID first, then the
                    ' virtual directory's default if that is enabled. Otherwise it stays -1 and no
                    ' login entry is looked up.
                    If m_Conn.DBID <> Nothing Then
                        dbid = CInt(m_Conn.DBID)
                    ElseIf virtualDirectory.EnableDefaultDBID Then
                        dbid = virtualDirectory.DefaultDBID
                    End If
                    If dbid <> -1 Then
                        Dim loginEntry As LoginEntry = virtualDirectory.GetLoginEntryByDBID(dbid)
                        If Not IsNothing(loginEntry) Then
                            TheDocumentBrowser.SetShowLatestVersionsOnlyFromVDir(loginEntry.ShowLatestVersionOnly)
                        End If
                        dbid.ToString()
                    End If
                End If

                ' The preview parameter gets a leading "&" only when it is non-empty, so a value
                ' "x" becomes "&x" and an empty value adds nothing, leaving no stray separator in
                ' the logoff, preferences and base URLs.
                Dim DbOrRepoParam As String = GetSafeDbOrRepoParam()
                Dim PreviewParam As String = GetSafePreviewParam()
                If Not String.IsNullOrEmpty(PreviewParam) Then
                    PreviewParam = "&" + PreviewParam
                End If
                LogoffLink.HRef = "Login.aspx?showlogin=yes&" + DbOrRepoParam + PreviewParam
                PrefsLink.HRef = "MyWebLink.aspx?" + DbOrRepoParam + PreviewParam
                HelpLink.InnerText = m_strings.GetString("STR_HELP")
                HelpLink.HRef = m_strings.GetString("BROWSE_HELP_TARGET")

                PoweredByText.InnerHtml = m_strings.GetString("STR_POWERED_BY_HTML")

                ' Search stays visible in the navigation control only if it was already enabled
                ' and either cloud mode is on or the session has the Search feature right.
                NavigationControl.ShowSearch = NavigationControl.ShowSearch And
                                                    (WLConnectionManager.CloudMode Or m_Conn.Session.HasAllFeatureRights(FeatureRights.Search))
                DocBrowseSearch.Visible = WLConnectionManager.CloudMode Or m_Conn.Session.HasAllFeatureRights(FeatureRights.Search)
                DocBrowseSearch.PostBackUrl = "~/Search.aspx?" + GetSafeDbOrRepoParam()

                ' Folder priority runs id, then startid, then the last folder opened on this
                ' connection if it is positive, and finally the root. A non-numeric id or startid
                ' makes CInt throw, and the outer handler deals with it.
                Dim FolderId As Integer = m_Conn.RootFolderId
                If Not IsNothing(Request.QueryString("id")) Then
                    FolderId = CInt(Request.QueryString("id"))
                ElseIf Not IsNothing(Request.QueryString("startid")) Then
                    FolderId = CInt(Request.QueryString("startid"))
                ElseIf Not IsNothing(m_Conn.OpenFolderId) AndAlso m_Conn.OpenFolderId > 0 Then
                    FolderId = m_Conn.OpenFolderId
                End If

                Dim media As EntryInfo = Nothing
                Dim mediaInfo As EFileInfo = Nothing
                ' With a mediaid present and streaming allowed, the page opens on the media file's
                ' parent folder, with shortcuts resolved to their target folder. Only supported
                ' extensions change the folder, and any failure restores the folder chosen above.
                If Not IsNothing(Request.QueryString("mediaid")) Then
                    If GlobalUserSettings.GetAllowMediaStreaming(Request) Then
                        Dim currentFolderId = FolderId
                        Try
                            Dim mediaId As Integer = Integer.Parse(Request.QueryString("mediaid"))
                            mediaInfo = WebLinkControls.WLConnection.GetEFileInfo(mediaId, m_Conn)
                            If MediaHelper.IsSupportedMediaExtension(mediaInfo.Extension) Then
                                media = m_Conn.OpenEntries.GetEntry(mediaId, OpenOption.Normal, ShortcutOption.None)
                                FolderId = CType(m_Conn.OpenEntries.GetEntry(media.ParentId, OpenOption.Normal, ShortcutOption.TargetFolder), FolderInfo).Id
                            End If
                        Catch ex As Exception
                            FolderId = currentFolderId
                        End Try
                    End If
                End If

                Dim SelectedEntry As EntryInfo = Nothing
                Try
                    ' If the folder cannot be opened, FolderId falls back to the root. The root
                    ' entry is then loaded only for the two listed error codes; for any other
                    ' error SelectedEntry stays Nothing.
                    SelectedEntry = m_Conn.OpenEntries.GetEntry(FolderId, OpenOption.Normal, ShortcutOption.None)
                Catch ex As ObnevioRepositoryException
                    FolderId = m_Conn.RootFolderId
                    If ex.ErrorCode = 9013 Or ex.ErrorCode = 9001 Then
                        SelectedEntry = m_Conn.OpenEntries.GetEntry(FolderId, OpenOption.Normal, ShortcutOption.None)
                    End If
                Catch ex As Exception
                End Try

                ' Check if the folder is a shortcut
                If Not SelectedEntry Is Nothing AndAlso SelectedEntry.EntryType = EntryType.Shortcut Then
                    Dim shortcutInfo As ShortcutInfo = CType(SelectedEntry, ShortcutInfo)
                    FolderId = m_Conn.OpenEntries.GetEntry(shortcutInfo.TargetId, OpenOption.Normal, ShortcutOption.TargetFolder).Id
                End If

                ' The "{0}" placeholder is left unformatted in the base URL. For example, with
                ' application path "/app" and folder 42, it begins "/app/fol/42/Row{0}.aspx?"
                ' followed by the repository and preview parameters.
                TheDocumentBrowser.BaseUrl = Request.ApplicationPath() + "/fol/" + CStr(FolderId) + "/Row{0}.aspx?" + DbOrRepoParam + PreviewParam
                SetBrowserStartID(FolderId)

                ' Without media, a "row" query value sets the starting row and the default start
                ' index of 1 is kept otherwise. With media, the start index is derived from the
                ' media name and the player is opened 100 ms after the document is ready.
                If IsNothing(media) Then
                    Dim BrowserStartIndex As Integer = 1
                    If Not IsNothing(Request.QueryString("row")) Then
                        BrowserStartIndex = CInt(Request.QueryString("row"))
                        TheDocumentBrowser.StartIndex = BrowserStartIndex
                    End If
                Else
                    TheDocumentBrowser.GetStartIndexByName(media.Name)
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "OpenMedia", "$(document).ready(function() {setTimeout(function() {" + MediaHelper.GetShowMediaJavascript(Request, DbOrRepoParam, media.Name, media.Id, mediaInfo.Extension) + "}, 100);});", True)
                End If
            End If

        Catch ex As Exception
            ' Errors are always logged. Remote users are transferred to the error page, while
            ' local requests rethrow so the full exception is shown.
            WLConnection.LogError(WLLogLevel.ERRORS, 0, ex)
            If (Not Request.IsLocal) Then
                Server.Transfer("Error.aspx")
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Points every folder-aware control at one folder and records it as the connection's open
    ''' folder. An entry that is missing or neither a Folder nor a Document makes the method call
    ''' itself again with the root folder ID.
    ''' </summary>
    Private Sub SetBrowserStartID(FolderID As Integer)
        Dim FolderEntry As EntryInfo = m_Conn.OpenEntries.GetEntry(FolderID, OpenOption.Normal, ShortcutOption.TargetFolder)
        If IsNothing(FolderEntry) OrElse Not (FolderEntry.EntryType = EntryType.Folder Or FolderEntry.EntryType = EntryType.Document) Then
            SetBrowserStartID(m_Conn.RootFolderId)
            Return
        End If

        TheFolderMetadata.SetFolder(FolderID)
        TheFolderRssLink.FolderId = FolderID
        TheDocumentBrowser.FolderID = FolderID
        FolderBreadcrumbNavigation.EntryID = FolderID
        DocBrowseSearch.CurrentFolder = FolderID
        TheFolderRssLink.FolderId = FolderID
        ' OpenFolderId is the state shared with Page_PreRender, which loads columns from it, and
        ' with later requests, which fall back to it when no id is given.
        m_Conn.OpenFolderId = FolderID

        ' A missing Read right is only logged at debug level; the controls have already been
        ' pointed at the folder and the method continues.
        Dim rights As EntryRights = FolderEntry.GetEffectiveRights()
        If (Not rights.HasFlag(EntryRights.Read)) Then
            Dim EnPermissionDeniedError As String = $"{String.Format(m_strings.GetString("STR_ENTRY_PERMISSION_DENIED"), FolderEntry.Id)} User ({m_Conn.Session.UserName}) does not have the read permissions on the entry."
            WLConnection.LogError(WLLogLevel.DEBUG, 0, EnPermissionDeniedError)
        End If

        Dim titleName As String
        ' For folder ID 1 the title uses the connection's display name instead of the entry name.
        ' The title is HTML-encoded because entry names come from the repository.
        If FolderID = 1 Then
            titleName = m_Conn.DisplayName
        Else
            titleName = FolderEntry.Name
        End If

        ' The script sets the width of the breadcrumb element's grandparent to the viewport width
        ' minus 290 pixels and runs again on every resize. For example, a 1280-pixel window gives
        ' a width of 990px.
        ResizeBreadcrumbScript.Text = $"<script>{"(function(){function a(){var c=(function(){var d=0,f=0;if(typeof(window.innerWidth)==""number""){d=window.innerWidth;f=window.innerHeight}else{if(document.documentElement&&(document.documentElement.clientWidth||document.documentElement.clientHeight)){d=document.documentElement.clientWidth;f=document.documentElement.clientHeight}else{if(document.body&&(document.body.clientWidth||document.body.clientHeight)){d=document.body.clientWidth;f=document.body.clientHeight}}}return{w:d,h:f}})();var e=document.getElementById(""FolderBreadcrumbNavigation"");var b=c.w-290;e.parentNode.parentNode.style.width=b+""px""}a();window.onresize=a})();"}</script>"
        ActivateTooltipsScript.Text = $"<script>{"(function(){ $('[data-toggle=popover]').popover(); $('[rel=tooltip]').tooltip(); })()"}</script>"
        Page.Title = Server.HtmlEncode(titleName) + " - " + m_strings.GetString("STR_OBNEVIO_WEBLINK")
    End Sub

    ''' <summary>
    ''' Restores sort settings from the preferences cookie, where SortField takes precedence over
    ''' SortColumn. Values that cannot be parsed are ignored and the browser keeps its defaults.
    ''' Columns are then chosen for the folder, with shortcuts resolved to their target; TryCast
    ''' passes Nothing when the entry is not a FolderInfo.
    ''' </summary>
    Private Sub SetFolderColumns(FolderID As Integer)
        Dim PageCookie As HttpCookie = Request.Cookies(PrefsCookieName)

        If Not IsNothing(PageCookie) Then
            Try
                If Not IsNothing(PageCookie.Values("SortField")) Then
                    TheDocumentBrowser.DefaultSortField = PageCookie.Values("SortField")
                ElseIf Not IsNothing(PageCookie.Values("SortColumn")) Then
                    TheDocumentBrowser.DefaultSortColumn = CInt(PageCookie.Values("SortColumn"))
                End If
                If Not IsNothing(PageCookie.Values("SortDirection")) Then
                    TheDocumentBrowser.DefaultSortDirection = CInt(PageCookie.Values("SortDirection"))
                End If
            Catch ex As Exception

            End Try
        End If

        Dim SelectedFolder As EntryInfo = m_Conn.OpenEntries.GetEntry(FolderID, OpenOption.Normal, ShortcutOption.None)
        ' Check if the folder is a shortcut
        If Not SelectedFolder Is Nothing AndAlso SelectedFolder.EntryType = EntryType.Shortcut Then
            Dim shortcutInfo As ShortcutInfo = CType(SelectedFolder, ShortcutInfo)
            SelectedFolder = m_Conn.OpenEntries.GetEntry(shortcutInfo.TargetId, OpenOption.Normal, ShortcutOption.TargetFolder)
            FolderID = SelectedFolder.Id
        End If
        Dim selectedColumns As ArrayList = ColumnSelect8.GetSelectedColumns(Me.Page, m_Conn, "BrowseColumns", TryCast(SelectedFolder, FolderInfo))

        TheDocumentBrowser.Columns = selectedColumns
    End Sub

    ''' <summary>
    ''' PreRender runs after Load and after the control event handlers, so the columns match
    ''' whatever folder a click finally selected. A zero or negative OpenFolderId skips column
    ''' setup.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles MyBase.PreRender
        If Not IsNothing(m_Conn.OpenFolderId) AndAlso m_Conn.OpenFolderId > 0 Then
            Dim FolderId As Integer = m_Conn.OpenFolderId
            SetFolderColumns(FolderId)
        End If
    End Sub

    ''' <summary>
    ''' A positive TargetEntryID, as set for a shortcut, replaces the clicked ID. Folders are
    ''' browsed in place on this page; every other entry type goes to the document viewer.
    ''' </summary>
    Private Sub TheDocumentBrowser_SelectedEntry(ByVal sender As Object, ByVal args As Global.WebLinkControls.SelectedEntryEventArgs) Handles TheDocumentBrowser.SelectedEntry

        Dim SelectedID As Integer = args.SelectedEntryID
        If args.TargetEntryID > 0 Then
            SelectedID = args.TargetEntryID
        End If

        If args.SelectedEntryType = EntryType.Folder Then
            If SelectedID <> args.SelectedEntryID Then
                SetBrowserStartID(SelectedID)
            Else
                SetBrowserStartID(SelectedID)
            End If
        Else
            Dim DbOrRepoParam As String = GetSafeDbOrRepoParam()

            Dim PreviewParam As String = GetSafePreviewParam()
            If Not String.IsNullOrEmpty(PreviewParam) Then
                PreviewParam = "&" + PreviewParam
            End If
            Try
                Dim SelectedDoc As DocumentInfo
                ' The entry is fetched before redirecting, so a repository error shows up next to
                ' the clicked row in the browser and not on the viewer page.
                SelectedDoc = m_Conn.OpenEntries.GetEntry(SelectedID, OpenOption.Normal, ShortcutOption.TargetFolder)
                Response.Redirect("~/DocView.aspx?id=" + CStr(SelectedID) + "&" + DbOrRepoParam + PreviewParam)
            Catch ex As Obnevio.RepositoryAccess.ObnevioRepositoryException
                ' A lost connection sends the user to login with the viewer URL escaped into dest.
                ' Other errors are shown against the originally clicked entry ID, not the shortcut
                ' target.
                If (LFError.IsDisconnected(ex)) Then
                    Server.Transfer("~/Login.aspx?dest=" + System.Uri.EscapeDataString(
                        "DocView.aspx?id=" + CStr(SelectedID) + "&" + DbOrRepoParam + PreviewParam))
                Else
                    TheDocumentBrowser.ShowError(args.SelectedEntryID, ex.Message)
                End If
            Catch ex As Exception
                TheDocumentBrowser.ShowError(args.SelectedEntryID, ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A breadcrumb click re-targets all controls at the chosen folder; columns follow in
    ''' Page_PreRender through OpenFolderId.
    ''' </summary>
    Private Sub FolderBreadcrumbNavigation_ClickedBreadcrumb(ByVal sender As Object, ByVal e As WebLinkControls.ClickedBreadcrumbEventArgs) Handles FolderBreadcrumbNavigation.ClickedBreadcrumb
        SetBrowserStartID(e.SelectedFolderID)
    End Sub

    ''' <summary>
    ''' The document browser raises this event when it finds the session gone, and the user is sent
    ''' back to login.
    ''' </summary>
    Private Sub TheDocumentBrowser_Disconnected(sender As Object, e As EventArgs) Handles TheDocumentBrowser.Disconnected
        RedirectToLogin()
    End Sub

    ''' <summary>
    ''' Only one of SortField or SortColumn is written per sort, but SortDirection is always
    ''' written. A cookie holding both from earlier sorts still resolves to SortField when read in
    ''' SetFolderColumns.
    ''' </summary>
    Private Sub TheDocumentBrowser_Sorted(sender As Object, e As WebLinkControls.SortEventArgs) Handles TheDocumentBrowser.Sorted
        If (e.SortField.Length > 0) Then
            SetCookie(PrefsCookieName, "SortField", e.SortField)
        Else
            SetCookie(PrefsCookieName, "SortColumn", e.SortColumn)
        End If
        SetCookie(PrefsCookieName, "SortDirection", e.EntrySortDirection)
    End Sub
    ''' <summary>
    ''' Paging changes which rows are shown, so the folder metadata is reloaded for the browser's
    ''' current folder.
    ''' </summary>
    Protected Sub TheDocumentBrowser_StartIndexChanged(sender As Object, e As EventArgs) Handles TheDocumentBrowser.StartIndexChanged
        TheFolderMetadata.SetFolder(TheDocumentBrowser.FolderID)
    End Sub

    ''' <summary>
    ''' This handles the same Sorted event as TheDocumentBrowser_Sorted, so a single sort both saves
    ''' the cookie and reloads the folder metadata.
    ''' </summary>
    Protected Sub TheDocumentBrowser_SortedChanged(sender As Object, e As EventArgs) Handles TheDocumentBrowser.Sorted
        TheFolderMetadata.SetFolder(TheDocumentBrowser.FolderID)
    End Sub

End Class
