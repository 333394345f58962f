' Renders a document viewer page. On first load it checks that the requested entry exists and can
' be read. It then fills toolbar text from localized strings and sets up the top and bottom page
' toolbars, the zoom dropdown, and the email, PDF and annotation controls from site configuration
' and the user's rights. A search built from a search-engine referrer or loaded by a searchhandle
' value can be attached to the image display. The entry name and the image UI flag are kept in
' ViewState across postbacks, while the title and mobile breadcrumb are rebuilt on every request.
' Event handlers redirect to related documents, versions, folders or the login page, and public
' functions supply argument strings for client-side script constructors.
Imports Obnevio.RepositoryAccess.Audit
Imports Obnevio.RepositoryAccess
Imports System.Text.RegularExpressions
Imports WebLinkControls
Imports WebLinkCommon
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports WLConfigUtility
Imports Util

Public Class DocViewM
    Inherits Connected
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub
    'Required by the Web Form Designer
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected Overrides Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'call the base
            CheckConnection()
        Catch ex As Threading.ThreadAbortException
            ' The transfer to the sign-in page ends the request; Mono does not raise the abort again itself.
            Throw
        Catch conex As Exception
            ' Any other connection failure ends Page_Load here with none of the setup below done
            ' and nothing logged.
            Return
        End Try
        ' The About link, its script and the stylesheet declaration are set on every request,
        ' postbacks included, because they are not kept in ViewState here.
        AboutLink.HRef = Page.ResolveUrl("~/About.aspx")
        SetUpAboutLinkScript(AboutLink)
        Page.Header.Controls.Add(New LiteralControl(GetStyleSheetDeclaration))
        Try
            ' Both toolbars get the connection on every request; Initialize is called on them only
            ' on first load, further down.
            ThePageNumberToolbar.Connection = m_Conn
            ThePageNumberToolbarBottom.Connection = m_Conn

            TheThumbDisplay.RegisterJavascriptInclude = False
            PdfDialog.RegisterJavascriptInclude = False


            ' currentConfig stays Nothing when no virtual directory settings are found for this
            ' account, and each later use checks for that first.
            Dim currentConfig As WLConfigUtility.WLVirtualDirectory = Nothing
            If WLConfigHelper.GetConfiguration(
                    WLConnectionManager.GetAccountId(m_Conn.Name)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName, currentConfig) Then
                Try
                    ' When ShowDocViewBreadcrumb is True, the breadcrumb div is visible and the
                    ' plain document name div gets display none; when False, the breadcrumb is
                    ' hidden and the name is shown instead.
                    BreadcrumbMobileDiv.Style.Item(System.Web.UI.HtmlTextWriterStyle.Visibility) = IIf(currentConfig.ShowDocViewBreadcrumb, "", "hidden")
                    DocumentNameDiv.Style.Item(System.Web.UI.HtmlTextWriterStyle.Display) = IIf(currentConfig.ShowDocViewBreadcrumb, "none", "")
                    ' A missing entry or a non-numeric id throws here, and the empty Catch
                    ' swallows it, leaving the name div as it was; the entry is checked again with
                    ' an error on first load.
                    Dim name As String = m_Conn.OpenEntries.GetEntry(CInt(Request.QueryString("id")), OpenOption.[default], ShortcutOption.resolve).Name
                    ' The name is HTML-encoded before FixNeutralCharsHTML runs on it, so markup in
                    ' an entry name is shown as text.
                    DocumentNameDiv.InnerHtml = String.Format("<a class=NonClickableBreadcrumb style='font-weight:600'>{0}</a>", Server.HtmlEncode(name).FixNeutralCharsHTML())
                Catch
                End Try

                If Not currentConfig.ShowPreferencesLink Then
                    ' A class is appended rather than assigned, so a Class value of "links"
                    ' becomes "links HidePreferences" and existing classes are kept.
                    TopRightLinks.Attributes("Class") = TopRightLinks.Attributes("Class") & " HidePreferences"
                End If
            End If

            Dim search As Obnevio.RepositoryAccess.Search = Nothing
            ' Highlighting from a search engine needs all three: settings were found, the setting
            ' is on, and the referrer is recognized as a search engine.
            If Not IsNothing(currentConfig) AndAlso currentConfig.HighlightSearchEngineParameters AndAlso SEReferrerParser.isSearchEngineReferrer(Request.UrlReferrer) Then
                'parse the referrer and create a LF search.
                Dim strDocID As String = Request.QueryString("id")
                ' CInt throws on a missing or non-numeric id, which goes to the outer handler and
                ' the error page.
                Dim strSearchQuery As String = SEReferrerParser.getLFSearchQuery(Request.UrlReferrer, CInt(strDocID))
                If Not String.IsNullOrEmpty(strSearchQuery) Then
                    ' An empty query from the referrer means no search is created, and search
                    ' stays Nothing for the checks further down.
                    search = SearchHelper.CreateSearchObject(m_Conn.Session, strSearchQuery)
                    search.BeginRun(True)
                    'save the search in cache here
                    OpenSearchUtil.AddToOpenSearchCache(Session, Request, search, 5)
                End If
            End If

            ' Everything in this block runs only on the first GET; on postbacks the controls rely
            ' on their view state and on the EntryName and ImageUIEnabled properties.
            If Not Page.IsPostBack Then
                'If the querystring has a database parameter, rebuild it.
                'We don't want a direct link to every view, but
                'we also need stateless support.
                Dim dbparams = GetSafeDbOrRepoParam()
                Dim previewParam = GetSafePreviewParam()
                ' The ampersand is added only when a preview parameter exists, so URLs built below
                ' get no dangling separator when it is empty.
                If Not String.IsNullOrEmpty(previewParam) Then
                    previewParam = "&" & previewParam
                End If

                Dim currentDocId As String = Request.QueryString("id")

                ShowAnnotationsCheck.Checked = TheImageDisplay.ShowAnnotations

                Dim searchId As String = Nothing
                If Not IsNothing(Request.QueryString("searchid")) Then
                    searchId = Request.QueryString("searchid")
                End If
                Dim openFile As String = Request.QueryString("openfile")
                ' The electronic file redirect needs a non-empty openfile value and an entry that
                ' is an electronic document; the cast throws if the entry is not a DocumentInfo.
                If Not IsNothing(openFile) AndAlso Len(openFile) > 0 AndAlso
                    CType(m_Conn.OpenEntries.GetEntry(CInt(currentDocId),
                      OpenOption.[default], ShortcutOption.resolve), DocumentInfo).IsElectronicDocument Then
                    ' With endResponse False no ThreadAbortException is raised, so the rest of
                    ' Page_Load and rendering still run before the browser follows the redirect.
                    Response.Redirect("ElectronicFile.aspx?docid=" & currentDocId & "&" & dbparams & previewParam, False)
                End If

                Dim entry = m_Conn.OpenEntries.GetEntry(CInt(currentDocId),
                      OpenOption.[default], ShortcutOption.resolve)
                ' The session error message is set first so the error page can show it, and the
                ' throw sends control to the outer Catch.
                If IsNothing(entry) Then
                    Dim msg As String = m_strings.GetString("STR_ENTRY_NOT_FOUND")
                    WLSession.GetSessionObject(Session).ConnectionManager.ErrorMsg = msg
                    Throw New Exception(String.Format(m_strings.GetString("STR_ENTRY_NOT_FOUND_SHOW_ID"), currentDocId))
                End If
                ' The user sees the entry name in the session message, while the logged exception
                ' carries the id and the user name.
                Dim effectiveRights As EntryRights = entry.GetEffectiveRights()
                If Not effectiveRights.HasFlag(EntryRights.Read) Then
                    Dim msg As String = String.Format(m_strings.GetString("STR_ENTRY_PERMISSION_DENIED"), entry.Name)
                    WLSession.GetSessionObject(Session).ConnectionManager.ErrorMsg = msg
                    Throw New Exception(String.Format(m_strings.GetString("STR_ENTRY_PERMISSION_DENIED"), entry.Id) & " User (" & m_Conn.Session.UserName & ") does not have the read permissions on the entry.")

                End If
                EntryName = entry.Name

                ' A missing or empty page value shows page 1; a non-numeric one makes
                ' Integer.Parse throw and ends on the error page.
                Dim pageNumber As Integer = 1 'by default show page 1
                If Not String.IsNullOrEmpty(Request.QueryString("page")) Then
                    pageNumber = Integer.Parse(Request.QueryString("page"))
                End If

                PrefsLink.InnerText = m_strings.GetString("STR_MY_WEBLINK")
                AboutLink.InnerText = m_strings.GetString("STR_ABOUT")
                LogoffLink.InnerText = m_strings.GetString("STR_LOGOUT")

                ' Under anonymous authentication there is no user to log off, so the logoff link
                ' is hidden by class.
                If WLConnectionManager.AnonymousAcsAuth Then
                    TopRightLinks.Attributes("Class") = TopRightLinks.Attributes("Class") & " HideLogoff"
                End If

                ' PrefsLink.HRef is replaced further down by a version that also carries docid.
                PrefsLink.HRef = "MyWebLink.aspx?" & dbparams & previewParam
                LogoffLink.HRef = "Login.aspx?showlogin=yes&" & dbparams & previewParam

                CType(HelpLink, HtmlControls.HtmlContainerControl).InnerText = m_strings.GetString("STR_HELP")
                CType(HelpLink, HtmlControls.HtmlAnchor).HRef = m_strings.GetString("DOCVIEW_HELP_TARGET")

                ' The email link shows only when settings exist, email is enabled, an SMTP server
                ' is named and the reply address passes IsValidEmailAddress; otherwise it is
                ' hidden but its href is still set.
                If IsNothing(currentConfig) OrElse
                    Not currentConfig.EnableEmail OrElse
                    String.IsNullOrEmpty(currentConfig.SMTPServer) OrElse
                    Not IsValidEmailAddress(currentConfig.ReplyAddress) Then
                    SendEmailLink.Style.Item("Display") = "none"
                End If
                SendEmailButton.Attributes("title") = m_strings.GetString("STR_SEND_EMAIL_LINK")
                ' For document 42 the link becomes "EmailDocument.aspx?id=42", with no database or
                ' preview parameters.
                SendEmailLink.HRef = String.Format("{0}?{1}={2}", "EmailDocument.aspx", "id", currentDocId.ToString)
                ZoomOutButton.Attributes("title") = m_strings.GetString("STR_ZOOM_OUT")
                ZoomInButton.Attributes("title") = m_strings.GetString("STR_ZOOM_IN")

                FullScreenButton.Attributes("title") = m_strings.GetString("STR_IMAGE_PANE_ONLY")
                FullScreenButton2.Attributes("title") = m_strings.GetString("STR_IMAGE_PANE_ONLY")

                NormalScreenButton.Attributes("title") = m_strings.GetString("STR_FULL_DOCUMENT_INFO")
                NormalScreenButton2.Attributes("title") = m_strings.GetString("STR_FULL_DOCUMENT_INFO")
                ShowAnnotationsCheck.Text = m_strings.GetString("STR_SHOW_ANNOTATIONS")
                PoweredByText.InnerHtml = m_strings.GetString("STR_POWERED_BY_HTML")

                'decide if we will show the search form on the nav bar
                NavigationControl.ShowSearch = NavigationControl.ShowSearch And (WLConnectionManager.CloudMode Or m_Conn.Session.HasAllFeatureRights(FeatureRights.PerformSearches))

                TheBreadcrumbNavigation.Connection = m_Conn
                TheBreadcrumbNavigation.EntryID = CInt(currentDocId)

                ' The same control list is handed to both toolbars so page changes from either one
                ' update the same displays.
                Dim requiredControls() As String = New String() _
                    {"TheImageDisplay",
                     "TheTextDisplay",
                     "TheThumbDisplay",
                     "TheFieldDisplay",
                     "PdfDialog",
                     "TheRelationshipDisplay",
                     "TheTagDisplay",
                     "TheVersionDisplay",
                     "TheElectFileLink",
                     "TheStickyNoteDisplay",
                     "TheAnnotationsDisplay",
                     "TheMediaStreamLink"}

                ' The URL template keeps two format placeholders for the toolbar to fill, followed
                ' by the database and preview parameters.
                ThePageNumberToolbar.Initialize(
                    CType(currentDocId, Integer),
                    pageNumber,
                    requiredControls,
                    Request.ApplicationPath & "/doc/{0}/Page{1}.aspx?" & dbparams & previewParam)

                'Initialize Bottom ToolBar with same controls
                ThePageNumberToolbarBottom.Initialize(
                    CType(currentDocId, Integer),
                    pageNumber,
                    requiredControls,
                    Request.ApplicationPath & "/doc/{0}/Page{1}.aspx?" & dbparams & previewParam)

                'set this only when the document loads the first time
                'this information should be retained later through subsequent postbacks
                If Not search Is Nothing Then
                    ' A search made from the referrer takes precedence; the searchhandle value is
                    ' read only when no such search was created.
                    Dim uuid As Guid = Guid.Parse(search.SearchUuid)
                    TheImageDisplay.SourceSearch = search
                Else
                    If Not IsNothing(Request.QueryString("searchhandle")) Then
                        'attempt to load search object out of querysting
                        Try
                            ' A malformed GUID or a failed lookup is swallowed, and the page then
                            ' shows without a source search.
                            Dim soUuid As Guid = Guid.Parse(Request.QueryString("searchhandle"))
                            Dim restSearch As Obnevio.RepositoryAccess.Search = Obnevio.RepositoryAccess.Search.Get(soUuid, m_Conn.Session)
                            TheImageDisplay.SourceSearch = restSearch
                        Catch

                        End Try
                    End If
                End If

                PrefsLink.HRef = "MyWebLink.aspx?docid=" & currentDocId & "&" & dbparams & previewParam

                ' Users without the export feature right never reach the auto-launch branch,
                ' whatever the openpdf value.
                If m_Conn.Session.HasAllFeatureRights(FeatureRights.ExportDocuments) Then
                    ' Auto-launch needs a non-empty openpdf value and no export reason
                    ' requirement; otherwise the dialog keeps its default behavior.
                    If (Len(Request.QueryString("openpdf")) > 0) AndAlso Not NeedsExportReason() Then
                        'when Users click specific POP link launching pdfviewer.aspx to open PDF, this part of the code was leading to docview. 
                        'In this case we hide the docview page and expect the pdfviewer page to be opened
                        Form1.Style.Add("display", "none")
                        ' The form is hidden and the PDF dialog opens by itself, so the viewer
                        ' page does not flash before the PDF viewer.
                        PdfDialog.AutoLaunch = True
                    End If
                Else
                    ' Without export rights the PDF dialog is not rendered at all, and the toolbar
                    ' link gets a class for the reduced layout.
                    PdfDialog.Visible = False
                    'no export permission: disable pdf link
                    'in order to display differently
                    ZoomInLink.Attributes("class") = "DocumentRightPanelToolbarLink"
                End If
                ' The dropdown starts with two disabled entries, a header and a separator,
                ' followed by the four zoom actions identified by their values.
                Dim ddHeader As New System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_ZOOM_DD_MOBILE_HEADER"), "HeaderVal")
                ddHeader.Attributes("disabled") = "disabled"
                ZoomDropDown.Items.Add(ddHeader)
                Dim ddSep As New System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_ZOOM_DD_MOBILE_SEPARATOR"), "SepVal")
                ddSep.Attributes("disabled") = "disabled"
                ZoomDropDown.Items.Add(ddSep)
                ZoomDropDown.Items.Add(New System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_ZOOM_DD_MOBILE_ZOOM_IN"), "ZoomInVal"))
                ZoomDropDown.Items.Add(New System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_ZOOM_DD_MOBILE_ZOOM_OUT"), "ZoomOutVal"))
                ZoomDropDown.Items.Add(New System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_ZOOM_DD_MOBILE_ZOOM_MIN"), "ZoomMinVal"))
                ZoomDropDown.Items.Add(New System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_ZOOM_DD_MOBILE_ZOOM_MAX"), "ZoomMaxVal"))
                ' Index 0 keeps the disabled header shown as the resting selection.
                ZoomDropDown.SelectedIndex = 0

                ' EnableImageUI takes a DocumentInfo, so the entry is converted here; it also
                ' applies the annotation permission and empty-document rules.
                EnableImageUI(entry)
                LogPageViewEvent()

                ' Media opens only when a mediaid value is present and streaming is allowed for
                ' this request.
                If Not IsNothing(Request.QueryString("mediaid")) AndAlso GlobalUserSettings.GetAllowMediaStreaming(Request) Then
                    Try
                        Dim id As Integer = entry.Id
                        ' A failed conversion or an unsupported extension means no script is
                        ' registered; exceptions are swallowed by the empty Catch.
                        Dim document As DocumentInfo = entry
                        If Media.MediaHelper.IsSupportedMediaExtension(document.Extension) Then
                            ' The script runs 100 milliseconds after document ready, and the URL
                            ' passed back is this page for the same entry, e.g.
                            ' "DocViewM.aspx?id=42&" followed by the database parameter.
                            Page.ClientScript.RegisterStartupScript(Me.GetType, "OpenMedia",
                                                                    "$(document).ready(function() {setTimeout(function() {" & Media.MediaHelper.GetShowMediaJavascript(Request, dbparams, entry.Name, entry.Id, document.Extension, String.Format("DocViewM.aspx?id={0}&{1}", entry.Id, GetSafeDbOrRepoParam())) & "}, 100);});",
                                                                    True)
                        End If

                    Catch ex As Exception
                    End Try
                End If
            End If

            ' The title is built on every request from the ViewState copy of the entry name, so
            ' postbacks keep it without another lookup.
            Page.Title = Server.HtmlEncode(EntryName) & " - " & m_strings.GetString("STR_OBNEVIO_WEBLINK")
            ' The breadcrumb list is cleared and rebuilt on every request, postbacks included.
            PopulateBreadCrumbCtrl()
        Catch ex As Exception
            ' Errors are logged first; remote clients are sent to the error page, while local
            ' requests rethrow so the details show.
            WLConnection.LogError(WLConfigUtility.WLLogLevel.Err, 0, ex)
            'Server.Transfer to display the error with query string from HttpContext
            If Not Request.IsLocal Then
                Server.Transfer("Error.aspx")
            Else
                Throw ex
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Fills the mobile breadcrumb from the current entry up to the root, deepest first, with each
    ''' item's value being the entry id; every failure is logged and leaves whatever items were
    ''' already added.
    ''' </summary>
    Private Sub PopulateBreadCrumbCtrl()
        MobileBreadCrumb.Items.Clear()
        Dim rootId As Integer = m_Conn.RootFolderId
        Dim addressPrefix As String = m_Conn.DisplayName
        Dim entry As EntryInfo = Nothing
        Try
            Dim strFolderId As String = Request.QueryString("id")
            'Get current folder
            entry = m_Conn.OpenEntries.GetEntry(Integer.Parse(strFolderId), OpenOption.[default], ShortcutOption.dontResolve)
            'if entry is null, just return
            If IsNothing(entry) Then
                Return
            End If
            'Add the current entry: this may well be a document, in which case won't need to remove last items
            MobileBreadCrumb.Items.Add(New System.Web.UI.WebControls.ListItem(addressPrefix & entry.Path, entry.Id))
            'get the entry's ancestors
            Dim atRootFolder As Boolean = False

            ' The walk stops at the root id, at a parent lookup that returns Nothing, or at either
            ' of the two repository error codes handled below.
            While Not atRootFolder
                Try
                    entry = m_Conn.OpenEntries.GetEntry(entry.ParentId, OpenOption.parentsOnly, ShortcutOption.resolve)
                    If Not IsNothing(entry) Then
                        Dim parentPath As String = addressPrefix & entry.Path
                        ' For an ancestor path "\A" this yields prefix plus "\A\", so folder items
                        ' always end with a backslash.
                        If Not parentPath.EndsWith("\") Then
                            parentPath += "\"
                        End If
                        MobileBreadCrumb.Items.Add(New System.Web.UI.WebControls.ListItem(parentPath, entry.Id))
                        'check if this entry is the root folder
                        If (entry.Id = rootId) Then
                            atRootFolder = True
                        End If
                    Else
                        atRootFolder = True
                    End If
                Catch lre As ObnevioRepositoryException
                    ' Only these two error codes end the walk quietly; any other repository error
                    ' is rethrown and ends up in the outer Catch, which logs it.
                    If lre.ErrorCode = 9013 Or lre.ErrorCode = 9001 Then
                        'no more ancestors
                        atRootFolder = True
                    Else
                        Throw lre
                    End If
                Catch ex As Exception
                    Throw ex
                End Try
            End While
            ' When the walk ended on an error code, entry is still the last ancestor found; if
            ' that is not the root, the root is appended so the list always reaches it in that
            ' case.
            If (Not IsNothing(entry)) AndAlso (entry.Id <> rootId) Then
                Dim rootEntry As EntryInfo
                Try
                    rootEntry = m_Conn.OpenEntries.GetEntry(rootId, OpenOption.[default], ShortcutOption.dontResolve)
                    If Not IsNothing(rootEntry) Then
                        Dim rootPath As String = addressPrefix & rootEntry.Path
                        If Not rootPath.EndsWith("\") Then
                            rootPath += "\"
                        End If
                        MobileBreadCrumb.Items.Add(New System.Web.UI.WebControls.ListItem(rootPath, rootEntry.Id))
                    End If
                Catch ex As Exception
                    ' A failed root lookup is logged and the list is kept without the root item.
                    Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.Err)
                End Try
            End If
            'Setup the base url
            MobileBreadCrumb.Attributes("baseurl") = Page.ResolveClientUrl("~/Browse.aspx")
        Catch ex As Exception
            ' Any failure, including a non-numeric id, is logged without reaching the page's error
            ' handling, so the page still renders.
            Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.Err)
        End Try
    End Sub

    ''' <summary>
    ''' Hides and unchecks the annotation toggle when the user lacks the right to view annotations
    ''' on this entry.
    ''' </summary>
    Private Sub CheckAnnotationPermissions(lfdoc As EntryInfo)
        Dim annotationRights As EntryRights = lfdoc.GetEffectiveRights()
        If Not annotationRights.HasFlag(EntryRights.ViewAnnotations) Then
            ShowAnnotationsCheck.Visible = False
            ShowAnnotationsCheck.Checked = False
        End If
    End Sub

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
    End Sub


    Private Function GetZoomJS() As String
        Return String.Empty
    End Function



    Private Sub LogPageViewEvent()
    End Sub

    Private Sub DisableImageUI()
        ZoomOutButton.Attributes("onclick") = "return false;"
        ZoomInButton.Attributes("onclick") = "return false;"
        ZoomDropDown.Attributes.Add("disabled", "disabled")
        'Hide Show Annotations checkbox
        ShowAnnotationsCheck.Visible = False
        ImageUIEnabled = False
    End Sub

    ''' <summary>
    ''' The order matters: the annotation toggle is made visible first, then DocHasNoPages and
    ''' CheckAnnotationPermissions may disable or hide it again.
    ''' </summary>
    Private Sub EnableImageUI(lfdoc As DocumentInfo)
        ZoomOutButton.Attributes.Remove("onclick")
        ZoomInButton.Attributes.Remove("onclick")
        ShowAnnotationsCheck.Visible = True
        ' A document with zero pages keeps the toggle visible but disabled and unchecked.
        If lfdoc.PageCount = 0 Then
            DocHasNoPages()
        End If
        CheckAnnotationPermissions(lfdoc)
        ' The flag goes into ViewState so it carries over to postbacks.
        ImageUIEnabled = True
    End Sub

    ''' <summary>
    ''' With no pages there is nothing to export or zoom, so the PDF dialog is removed and the right
    ''' toolbar is hidden, while the email link gets a text-button class.
    ''' </summary>
    Private Sub DocHasNoPages()
        PdfDialog.Visible = False
        SendEmailLink.Attributes("class") = "DocumentRightPanelToolbarLink TextButton"
        RightToolbar.Style("display") = "none"

        'Hide Show Annotations checkbox
        ShowAnnotationsCheck.Enabled = False

        'set checked to false
        ShowAnnotationsCheck.Checked = False
    End Sub

    ''' <summary>
    ''' Reading the flag before it was ever set stores and returns False, so the getter never
    ''' returns a missing value.
    ''' </summary>
    Private Property ImageUIEnabled() As Boolean
        Get
            If (IsNothing(ViewState("ImageUIEnabled"))) Then
                ViewState("ImageUIEnabled") = False
            End If
            Return ViewState("ImageUIEnabled")
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ImageUIEnabled") = Value
        End Set
    End Property

    Private Function GetZoomIncrement() As Integer
        Return 500
    End Function

    ''' <summary>
    ''' The dbid value is passed through GetValidDbid before it is put back into the URL; an empty
    ''' value adds no parameter.
    ''' </summary>
    Private Sub TheRelationshipDisplay_SelectedLink(ByVal sender As Object, ByVal args As WebLinkControls.SelectedLinkEventArgs) Handles TheRelationshipDisplay.SelectedLink
        Dim dbid As String = Request.QueryString("DBID")
        If Len(dbid) > 0 Then
            dbid = "&dbid=" & dbid.GetValidDbid()
        End If
        ' The redirect goes to DocView.aspx and ends the response, so nothing after it runs.
        Response.Redirect("DocView.aspx?id=" & args.SelectedDocID & dbid)
    End Sub

    Private Sub TheVersionDisplay_SelectedVersion(ByVal sender As Object, ByVal args As WebLinkControls.SelectedLinkEventArgs) Handles TheVersionDisplay.SelectedVersion
        Dim dbid As String = Request.QueryString("DBID")
        If Len(dbid) > 0 Then
            dbid = "&dbid=" & dbid.GetValidDbid()
        End If
        Response.Redirect("DocView.aspx?id=" & args.SelectedDocID & dbid)
    End Sub

    ''' <summary>
    ''' The rollover handlers place each URL inside single-quoted script strings, so hovering shows
    ''' hoverSrc and leaving restores src.
    ''' </summary>
    Private Sub SetImgSrc(ByRef img As System.Web.UI.HtmlControls.HtmlImage, ByVal src As String, ByVal hoverSrc As String)
        img.Src = src
        img.Attributes("onmouseover") = "this.src = '" & hoverSrc & "'"
        img.Attributes("onmouseout") = "this.src = '" & src & "'"
    End Sub

    Private Sub DisplayScale()
        ' The scale is divided by 100 for display, so a Scale of 15000 shows as "150%" in the
        ' first dropdown entry.
        ZoomDropDown.Items(0).Text = CType(TheImageDisplay.Scale / 100, String) & "%"
        ZoomDropDown.SelectedIndex = 0
    End Sub

    Private Sub ShowAnnotationsCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowAnnotationsCheck.CheckedChanged
        ' Postbacks from the checkbox pass its state straight on to the image display.
        TheImageDisplay.ShowAnnotations = ShowAnnotationsCheck.Checked
    End Sub

    Private Sub TheBreadcrumbNavigation_ClickedBreadcrumb(ByVal sender As Object, ByVal e As WebLinkControls.ClickedBreadcrumbEventArgs) Handles TheBreadcrumbNavigation.ClickedBreadcrumb
        ' The folder id from the clicked crumb and the database parameter carry the user into the
        ' folder browser.
        Response.Redirect("~/Browse.aspx?id=" & e.SelectedFolderID & "&" & GetSafeDbOrRepoParam)
    End Sub

    Private Sub RedirectToLogin()
        'redirect to login page and remember our address in the dest parameter
        Server.Transfer("Login.aspx?dest=" & Uri.EscapeDataString("DocView.aspx?id=") & Request.QueryString("id") & "&" & GetSafeDbOrRepoParam())
    End Sub

    Private Sub ThePageNumberToolbar_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles ThePageNumberToolbar.Disconnected
        ' A lost connection reported by the toolbar sends the user to sign in, and the login page
        ' gets this document's address as its destination.
        RedirectToLogin()
    End Sub

    Private Sub ThePageNumberToolbar_InvalidDocument(ByVal sender As Object, ByVal e As EventArgs) Handles ThePageNumberToolbar.InvalidDocument
        ' An invalid document returns the user to browsing with only the database parameter.
        Response.Redirect("Browse.aspx?" & GetSafeDbOrRepoParam)
    End Sub

    ''' <summary>
    ''' An export reason is needed when the user may export and at least one audit reason is defined
    ''' for exporting document images.
    ''' </summary>
    Private Function NeedsExportReason() As Boolean
        Dim reasons As System.Collections.ICollection = m_Conn.GetAuditReasons(AuditEventType.ExportDocumentImage)
        Return m_Conn.Session.HasAllFeatureRights(FeatureRights.ExportDocuments) AndAlso (reasons.Count > 0)
    End Function

    ''' <summary>
    ''' Set once on first load and read from ViewState afterwards; it is Nothing if first load
    ''' failed before it was set.
    ''' </summary>
    Private Property EntryName() As String
        Get
            Return ViewState("EntryName")
        End Get
        Set(ByVal Value As String)
            ViewState("EntryName") = Value
        End Set
    End Property

    ''' <summary>
    ''' For example, the result is "'a','b','c'" when the zoom out link, zoom in link and dropdown
    ''' have client ids a, b and c, ready to paste into a script call.
    ''' </summary>
    Public Function GetZoomConstructorArgs() As String
        Dim retStr As String
        retStr = String.Empty & _
            "'" & ZoomOutLink.ClientID & "'"
        retStr &= ",'" & ZoomInLink.ClientID & "'"
        retStr &= ",'" & ZoomDropDown.ClientID & "'"
        Return retStr
    End Function

    ''' <summary>
    ''' For display name "Repo" and id 42 this returns "'Repo',42"; a missing or non-numeric id
    ''' gives 0, and the invariant culture keeps the number free of group separators.
    ''' </summary>
    Public Function GetAnalyticsConstructorArgs() As String
        Dim retStr As String
        retStr = (String.Empty) & "'" & m_Conn.DisplayName & "'"
        Dim docId As Integer = 0
        Integer.TryParse(Request.QueryString("id"), docId)
        retStr &= "," & docId.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Return retStr
    End Function

    ''' <summary>
    ''' The localized message is wrapped in double quotes so it can be used directly as a script
    ''' string argument.
    ''' </summary>
    Public Function GetConnectionErrConstructorArgs() As String
        Dim retStr As String
        retStr = String.Empty & """" & m_strings.GetString("STR_LOST_CONNECTION_MSG") & """"
        Return retStr
    End Function

    Private Function IsValidEmailAddress(ByVal address As String) As Boolean
        If String.IsNullOrEmpty(address) Then
            Return False
        End If
        Return Regex.IsMatch(address,
               "[0-9a-zA-Z]([-.\w]*[0-9a-zA-Z_+])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9}$")
    End Function

End Class
