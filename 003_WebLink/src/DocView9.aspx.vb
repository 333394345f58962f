' Renders the document viewer page. It first validates the repository connection, then adds theme
' and thumbnail script headers and sends mobile browsers to a separate page. It applies
' per-virtual-directory viewer defaults, and on the first request it loads the entry, checks read
' rights, and fills toolbar labels and links. It also initialises the page-number toolbar with the
' sibling display controls. A search taken from a search-engine referrer, or named by a
' "searchhandle" query value, is attached to the image display. ViewState carries the entry name
' and the image-UI flag across postbacks. Failures in the main load path are logged and
' transferred to the error page, except on local requests, where they are rethrown.
Imports Obnevio.RepositoryAccess
Imports WebLinkControls
Imports WebLinkCommon
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports WLConfigUtility
Imports Util

Partial Public Class DocView9
    Inherits Connected

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    'Placeholder declaration required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Starts True and is cleared only by DocHasNoPages; HasPages exposes it to the page markup.
    ''' </summary>
    Private m_hasPages As Boolean = True

    ''' <summary>
    ''' CSS classes identifying the browser, set only for IE; for example, version "11.0" yields "ie
    ''' ie11". For other browsers it stays Nothing.
    ''' </summary>
    Protected BrowseIdentifierClasses As String

#Region "Page Life Time"
    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Order matters: the connection check must pass before anything touches m_Conn, and the mobile
    ''' transfer happens before any repository work. Only the first request loads the entry and
    ''' builds links; postbacks reuse ViewState and redo just the configuration and name display.
    ''' </summary>
    Protected Overrides Sub Page_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        ' A ThreadAbortException from the sign-in transfer is rethrown so the request really ends.
        ' Any other failure returns at once and leaves the page unbuilt.
        Try
            CheckConnection()
        Catch ex As Threading.ThreadAbortException
            ' The transfer to the sign-in page ends the request; Mono does not raise the abort again itself.
            Throw
        Catch ex As Exception
            '
            'Connection validation failed. Fall back on the attribute-based mechanism,
            'which will redirect to error or login page.
            '
            Return
        End Try

        'Adding the about link because it has not been property initiated when base.OnInit. 
        'We root it directly to About.aspx.
        AboutLink.HRef = Page.ResolveUrl("~/About.aspx")
        ' The about link needs its client script wired here as well as its target URL.
        SetUpAboutLinkScript(AboutLink)

        'Set the theme
        Page.Header.Controls.Add(New LiteralControl(GetStyleSheetDeclaration()))

        ' BrowseIdentifierClasses is built only for IE; the major version is the text before the
        ' first dot of the reported version.
        If (Request.Browser.IsBrowser("IE")) Then
            'set css class
            BrowseIdentifierClasses = "ie "
            Dim version As String = Request.Browser.Version
            If (Not String.IsNullOrEmpty(version)) Then
                BrowseIdentifierClasses += "ie" & version.Substring(0, version.IndexOf("."))
            End If
        End If

        ' The thumbnail script variant depends on the document's page count; see
        ' GetThumbDisplayJsDeclaration.
        Page.Header.Controls.Add(New LiteralControl(GetThumbDisplayJsDeclaration()))

        '
        'Redirect to the mobile page if the request is from a mobile device.
        '
        Try
            ' Server.Transfer keeps the original query string and form data because preserveForm
            ' is True, so the mobile page sees the same id.
            If Util.MobileBrowsersUtil.IsMobileBrowser(Request) Then
                Server.Transfer("DocViewM.aspx", True)
                Return
            End If

        Catch ex As Threading.ThreadAbortException
            ' The abort raised by a successful transfer must propagate, or the request would
            ' continue into the desktop page setup.
            Throw
        Catch ex As Exception
            'Server.Transfer <> Response.Redirect, so must catch exceptions locally
            WLConnection.LogError(WLLogLevel.WARNING, 0, ex)
            ' Remote clients get the generic error page, while local requests rethrow so the
            ' developer sees the exception.
            If Not Request.IsLocal Then
                Server.Transfer("Error.aspx")
                Return
            Else
                Throw
            End If
        End Try

        Try
            ' The toolbar needs the connection before Initialize is called further down.
            ThePageNumberToolbar.Connection = Me.m_Conn

            ' Configuration is looked up per account, derived from this connection's name.
            Dim objConfig As WLConfig = _
                WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_Conn.Name))


            Dim vdInfo As WLVirtualDirectory = Nothing
            ' vdInfo stays Nothing when no virtual directory entry matches. The checks below and
            ' the swallowed exception in the breadcrumb block depend on that.
            If (objConfig.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), vdInfo)) Then

                ' A scale already set on the control wins over the configured zoom; the configured
                ' value is applied only when it differs from its default.
                If Not Me.TheImageDisplay.HasSetScale AndAlso
                    vdInfo.ImageViewerZoom <> Nothing Then
                    Me.TheImageDisplay.Scale = vdInfo.ImageViewerZoom
                End If

                ' Only the exact values "PAN" and "ZOOM" change the default cursor; anything else
                ' leaves the control's own default.
                If Not Me.TheImageDisplay.HasSetCursorMode Then
                    If vdInfo.ImageViewerCursor = "PAN" Then
                        TheImageDisplay.DefaultCursorMode = ImageDisplay8Mode.Pan
                    ElseIf vdInfo.ImageViewerCursor = "ZOOM" Then
                        TheImageDisplay.DefaultCursorMode = ImageDisplay8Mode.Zoom
                    End If
                End If

                ' Hiding is done by appending a CSS class, so the link is still rendered.
                If Not vdInfo.ShowPreferencesLink Then
                    TopRightLinks.Attributes("Class") &= " HidePreferences"
                End If

            End If

            Dim referrerSearch As Obnevio.RepositoryAccess.Search = Nothing

            ' Highlighting from a search-engine referrer runs only when the directory enables it.
            ' A missing or non-numeric id makes CInt throw, and the outer handler turns that into
            ' the error page.
            If vdInfo IsNot Nothing AndAlso vdInfo.HighlightSearchEngineParameters _
                AndAlso WebLinkControls.SEReferrerParser.isSearchEngineReferrer(Request.UrlReferrer) Then
                Dim idstr As String = Request.QueryString("id")
                Dim queryString As String = WebLinkControls.SEReferrerParser.getLFSearchQuery(Request.UrlReferrer, CInt(idstr))
                If Not String.IsNullOrEmpty(queryString) Then
                    ' The search is started and then stored in the session's open-search cache, so
                    ' later requests can find it by its UUID.
                    referrerSearch = WebLinkControls.SearchHelper.CreateSearchObject(m_Conn.Session, queryString)
                    referrerSearch.BeginRun(True)

                    OpenSearchUtil.AddToOpenSearchCache(Session, Request, referrerSearch, 5)
                End If
            End If

            ' All of the entry loading, rights checks, labels and link building happens only on
            ' the first request; postbacks rely on ViewState and control state instead.
            If Not Me.Page.IsPostBack Then
                ' Every generated link carries the repository parameter. Preview parameters get a
                ' leading "&" only when present, so an empty value adds nothing.
                Dim ConnectionString As String = GetSafeDbOrRepoParam()
                Dim PreviewParams As String = GetSafePreviewParam()
                If Not String.IsNullOrEmpty(PreviewParams) Then
                    PreviewParams = "&" & PreviewParams
                End If
                Dim DOCID As String = Request.QueryString("id")

                Me.ShowAnnotationsCheck.Checked = TheImageDisplay.ShowAnnotations

                Dim searchId As String
                If (Not IsNothing(Request.QueryString("searchid"))) Then
                    searchId = Request.QueryString("searchid")
                End If

                Dim autoOpenFile As String = Request.QueryString("openfile")
                ' For electronic documents with "openfile" set, the browser is redirected to the
                ' file page. Because endResponse is False, the rest of Page_Load still runs for
                ' this request.
                If Not IsNothing(autoOpenFile) AndAlso Len(autoOpenFile) > 0 Then
                    Dim LFElectronicDocument As DocumentInfo = _
                        DirectCast(m_Conn.OpenEntries.GetEntry(DOCID, OpenOption.None, ShortcutOption.NoFollowShortcut), DocumentInfo)
                    If LFElectronicDocument.IsElectronicDocument Then
                        Response.Redirect("ElectronicFile.aspx?docid=" & DOCID & "&" & ConnectionString & PreviewParams, False)
                    End If
                End If

                ' A missing entry sets the session error message for the error page and then
                ' throws, so the outer catch logs it and transfers.
                Dim lfdoc As EntryInfo = DirectCast(m_Conn.OpenEntries.GetEntry(DOCID, OpenOption.None, ShortcutOption.NoFollowShortcut), EntryInfo)
                If IsNothing(lfdoc) Then
                    'STR_ENTRY_NOT_FOUND = Entry not found.
                    Dim entryNotFound As String = m_strings.GetString("STR_ENTRY_NOT_FOUND")
                    WebLinkControls.WLSession.GetSessionObject(Session).ConnectionManager.ErrorMsg = entryNotFound

                    'STR_ENTRY_NOT_FOUND_SHOW_ID = "Entry with ID {0} does not exist."
                    Throw New Exception(String.Format(m_strings.GetString("STR_ENTRY_NOT_FOUND_SHOW_ID"), DOCID))
                End If

                ' The user needs ReadEntryOrFieldValues on the entry. Otherwise the session
                ' message uses the entry name, while the thrown message for the log uses the id
                ' and user name.
                Dim entryRights As EntryRights = lfdoc.GetEffectiveRights()
                If Not entryRights.HasFlag(EntryRights.ReadEntryOrFieldValues) Then
                    Dim readPermissionDeniedMsg As String = String.Format(m_strings.GetString("STR_ENTRY_PERMISSION_DENIED"), lfdoc.Name)
                    WebLinkControls.WLSession.GetSessionObject(Session).ConnectionManager.ErrorMsg = readPermissionDeniedMsg

                    Throw New Exception(String.Format(m_strings.GetString("STR_ENTRY_PERMISSION_DENIED"), lfdoc.Id) & " User (" & _
                        m_Conn.Session.UserName & ") does not have the read permissions on the entry.")
                End If

                ' Kept in ViewState so the title set at the end of Page_Load also works on
                ' postbacks.
                Me.EntryName = lfdoc.Name

                ' Defaults to page 1. A non-numeric "page" value makes Integer.Parse throw, and
                ' that is handled by the outer catch.
                Dim pageNum As Integer = 1
                If (Not String.IsNullOrEmpty(Request.QueryString("page"))) Then
                    pageNum = Integer.Parse(Request.QueryString("page"))
                End If

                PrefsLink.InnerText = m_strings.GetString("STR_MY_WEBLINK")
                AboutLink.InnerText = m_strings.GetString("STR_ABOUT")
                LogoffLink.InnerText = m_strings.GetString("STR_LOGOUT")
                ' Under anonymous authentication the logoff link is hidden through a CSS class.
                If WLConnectionManager.AnonymousAcsAuth Then
                    TopRightLinks.Attributes("Class") &= " HideLogoff"
                End If

                ' This href is overwritten below with a docid-bearing version once the entry is
                ' known to be readable.
                PrefsLink.HRef = "MyWebLink.aspx?" & ConnectionString & PreviewParams
                LogoffLink.HRef = "Login.aspx?showlogin=yes&" & ConnectionString & PreviewParams

                Me.HelpLink.InnerText = m_strings.GetString("STR_HELP")
                Me.HelpLink.HRef = m_strings.GetString("DOCVIEW_HELP_TARGET")

                Me.ViewImageLink.InnerText = m_strings.GetString("STR_SHOW_IMAGE")
                Me.ViewTextLink.InnerText = m_strings.GetString("STR_SHOW_TEXT")

                Me.FullScreenButton.Attributes("title") = m_strings.GetString("STR_FULLSCREEN")
                Me.NormalScreenButton.Attributes("title") = m_strings.GetString("STR_NORMAL_MODE")

                Me.PanButton.Attributes("title") = m_strings.GetString("STR_PAN")
                Me.ZoomButton.Attributes("title") = m_strings.GetString("STR_ZOOM")

                ' The email link is hidden unless the directory is configured with both an SMTP
                ' server and a reply address that passes IsValidEmailAddress.
                If (vdInfo Is Nothing) OrElse String.IsNullOrEmpty(vdInfo.SMTPServer) OrElse Not IsValidEmailAddress(vdInfo.ReplyAddress) Then
                    Me.SendEmailLink.Style("Display") = "none"
                End If

                Me.SendEmailButton.Attributes("title") = m_strings.GetString("STR_SEND_EMAIL_LINK")

                ' For example, DOCID "42" and repository parameter P give
                ' "EmailDocument.aspx?id=42&P". Unlike the other links, preview parameters are not
                ' appended.
                Me.SendEmailLink.HRef = String.Format("{0}?{1}={2}{3}", _
                                                      "EmailDocument.aspx", _
                                                      "id", _
                                                      DOCID.ToString, _
                                                      "&" & ConnectionString)

                Me.ZoomOutButton.Attributes("title") = m_strings.GetString("STR_ZOOM_OUT")
                Me.ZoomInButton.Attributes("title") = m_strings.GetString("STR_ZOOM_IN")
                Me.ZoomPageFitButton.Attributes("title") = m_strings.GetString("STR_ZOOM_PAGE_FIT")
                Me.ZoomWidthFitButton.Attributes("title") = m_strings.GetString("STR_ZOOM_WIDTH_FIT")

                Me.ShowAnnotationsCheck.Text = m_strings.GetString("STR_SHOW_ANNOTATIONS")

                Me.PoweredByText.InnerHtml = m_strings.GetString("STR_POWERED_BY_HTML")
                ' Search stays visible only if it was already enabled and either cloud mode is on
                ' or the session has Search feature rights.
                Me.NavigationControl.ShowSearch = Me.NavigationControl.ShowSearch And
                                                  (WLConnectionManager.CloudMode Or m_Conn.Session.HasAllFeatureRights(FeatureRights.Search))

                Me.TheBreadcrumbNavigation.Connection = Me.m_Conn
                Me.TheBreadcrumbNavigation.EntryID = DOCID

                ' Control IDs of the sibling displays, handed to the page-number toolbar together
                ' with the document and start page.
                Dim NeighboringObjects() As String = {"TheImageDisplay", _
                                                      "TheTextDisplay", _
                                                      "TheThumbDisplay", _
                                                      "TheFieldDisplay", _
                                                      "PdfDialog", _
                                                      "TheRelationshipDisplay", _
                                                      "TheTagDisplay", _
                                                      "TheVersionDisplay", _
                                                      "TheElectFileLink", _
                                                      "TheStickyNoteDisplay", _
                                                      "TheAnnotationsDisplay", _
                                                      "TheMediaStreamLink"}

                ' The URL template keeps its {0} and {1} placeholders, and the repository and
                ' preview parameters are already appended.
                Me.ThePageNumberToolbar.Initialize(DOCID, _
                                                   pageNum, _
                                                   NeighboringObjects, _
                                                   Request.ApplicationPath & "/doc/{0}/Page{1}.aspx?" & ConnectionString & PreviewParams)

                '
                'Hide the separator after thumb and email/export button.
                '
                If Me.SendEmailLink.Style("Display") = "none" AndAlso
                    Not Me.TheElectFileLink.Visible Then
                    ' The export separator is needed only if the email link or the electronic-file
                    ' link is shown.
                    Me.ExportSeparator.Style("Display") = "none"
                End If

                ' Documents with zero pages lose both separators. Any failure reading the page
                ' count is ignored, and the separators stay.
                If (lfdoc.EntryType = EntryType.Document) Then
                    Try
                        If (CType(lfdoc, DocumentInfo).PageCount = 0) Then
                            Me.PagerSeparator.Style("Display") = "none"
                            Me.ExportSeparator.Style("Display") = "none"
                        End If
                    Catch
                    End Try
                End If

                ' A referrer-derived search takes precedence over a "searchhandle" query value.
                If (referrerSearch IsNot Nothing) Then
                    Dim searchUuid As Guid = Guid.Parse(referrerSearch.SearchUuid)
                    DirectCast(Me.TheImageDisplay, DocumentDisplayWithSearch).SourceSearch = referrerSearch
                ElseIf Not IsNothing(Request.QueryString("searchhandle")) Then
                    Try
                        ' An unparsable GUID or a search that no longer exists throws, and the
                        ' page simply shows no search highlighting.
                        Dim UUID As Guid = Guid.Parse(Request.QueryString("searchhandle"))
                        Dim theRunningSearch As Obnevio.RepositoryAccess.Search = Obnevio.RepositoryAccess.Search.Get(UUID, m_Conn.Session)
                        DirectCast(Me.TheImageDisplay, DocumentDisplayWithSearch).SourceSearch = theRunningSearch
                    Catch ex As Exception 'search has been cleaned up, so we just skip it
                    End Try
                End If

                ' This replaces the earlier preferences href so the preferences page knows which
                ' document to return to.
                PrefsLink.HRef = "MyWebLink.aspx?docid=" & DOCID & "&" & ConnectionString & PreviewParams

                ' With export rights and "openpdf" set, the form is hidden and the PDF dialog
                ' launches on load, but only when no audit reason must be collected first. Without
                ' export rights, the PDF controls are removed and the zoom-in link takes a
                ' different class.
                If m_Conn.Session.HasAllFeatureRights(FeatureRights.Export) Then
                    If (Len(Request.QueryString("openpdf")) > 0) AndAlso (Not NeedsExportReason()) Then
                        Me.Form1.Style.Add("display", "none")
                        Me.PdfDialog.AutoLaunch = True
                    End If
                Else
                    Me.PdfDialog.Visible = False
                    Me.PdfSeparator.Visible = False
                    Me.ZoomInLink.Attributes("class") = "DocumentRightPanelToolbarLink"
                End If

                ' EnableImageUI also applies the annotation permission check and the no-pages
                ' adjustments.
                EnableImageUI(lfdoc)
                LogPageViewEvent()

                '
                ' Trying to start streaming with the media id parameter.
                '
                If Not IsNothing(Request.QueryString("mediaid")) AndAlso GlobalUserSettings.GetAllowMediaStreaming(Request) Then
                    ' Media streaming starts only for supported extensions. Any failure getting
                    ' the file info leaves the page without autoplay.
                    Try
                        Dim fileInfo As EFileInfo = WLConnection.GetEFileInfo(lfdoc.Id, m_Conn)
                        If WebLinkControls.Media.MediaHelper.IsSupportedMediaExtension(fileInfo.Extension) Then
                            ' The show-media script runs 100 ms after the DOM is ready, with a
                            ' return URL pointing back to this document.
                            Page.ClientScript.RegisterStartupScript(Me.GetType, "OpenMedia", "$(document).ready(" & _
                                                    "function() {" & _
                                                    "setTimeout(function() {" & _
                                                     WebLinkControls.Media.MediaHelper.GetShowMediaJavascript(Me.Request, _
                                                                                                          ConnectionString, _
                                                                                                          lfdoc.Name, _
                                                                                                          lfdoc.Id, _
                                                                                                          fileInfo.Extension, _
                                                                                                          String.Format("DocView.aspx?id={0}&{1}", lfdoc.Id, ConnectionString)) & _
                                                    "}, 100);" & _
                                                    "});", True)
                        End If
                    Catch ex As Exception
                        'Do nothing if we fail to get the document extension
                    End Try
                End If
            End If

            ' Runs on every request, including postbacks. When vdInfo is Nothing, the resulting
            ' exception is swallowed and the default breadcrumb and name display stay in place.
            Try
                TheBreadcrumbNavigation.HideBreadcrumb = Not vdInfo.ShowDocViewBreadcrumb
                ' The name div and the breadcrumb are exclusive: the plain name shows only when
                ' the breadcrumb is hidden.
                Me.DocumentNameDiv.Style(HtmlTextWriterStyle.Display) = IIf(vdInfo.ShowDocViewBreadcrumb, "none", "")
                ' The id value may be a comma-separated list; only the first entry's name is
                ' displayed.
                Dim docIds() As String = Split(Request.QueryString("id"), ",")

                Dim docName As String = m_Conn.OpenEntries.GetEntry(docIds(0), OpenOption.None, ShortcutOption.NoFollowShortcut).Name

                ' The name is HTML-encoded before going into InnerHtml; FixNeutralCharsHTML then
                ' adjusts the encoded text.
                Me.DocumentNameDiv.InnerHtml = String.Format(
                        "<a class=NonClickableBreadcrumb style='font-weight:600' tabindex='-1'>{0}</a>",
                        Server.HtmlEncode(docName).FixNeutralCharsHTML())
            Catch ex As Exception
                ' Do nothing if settings is not found.
            End Try
            ' EntryName comes from ViewState, so this works on postbacks as well as the first
            ' load.
            Me.Page.Title = Server.HtmlEncode(EntryName) & " - " & m_strings.GetString("STR_OBNEVIO_WEBLINK")

        Catch ex As Exception
            'Server.Transfer <> Response.Redirect, so must catch exceptions locally
            WLConnection.LogError(WLLogLevel.WARNING, 0, ex)
            ' As with the mobile transfer, only remote requests are sent to the error page; local
            ' ones rethrow.
            If Not Request.IsLocal Then
                Server.Transfer("Error.aspx")
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adjusts the UI for a document with no image pages by removing PDF export, disabling
    ''' annotations and hiding the text/image separator, then records that in m_hasPages.
    ''' </summary>
    Private Sub DocHasNoPages()
        Me.PdfDialog.Visible = False
        Me.PdfSeparator.Visible = False
        Me.ShowAnnotationsCheck.Enabled = False
        Me.ShowAnnotationsCheck.Checked = False
        TextImageSeparator.Style("visibility") = "hidden"
        m_hasPages = False
    End Sub

    Protected Function HasPages() As Boolean
        Return m_hasPages
    End Function

    ''' <summary>
    ''' Emits a script tag for the thumbnail resources. Documents with more than 200 pages get the
    ''' ThumbDisplay8 file instead of ThumbDisplay8s. Any failure, such as a missing id or a
    ''' non-document entry, keeps the default path.
    ''' </summary>
    Protected Function GetThumbDisplayJsDeclaration() As String
        Dim template As String = "<script type=""text/javascript"" src=""{0}""></script>"

        Dim jsResourcePath As String = "javascript/resources/ThumbDisplay8s.res.js"
        Try
            Dim entryId As String = Request.QueryString("id")
            Dim lfdoc As DocumentInfo = _
                DirectCast(m_Conn.OpenEntries.GetEntry(entryId, OpenOption.None, ShortcutOption.NoFollowShortcut), DocumentInfo)
            If lfdoc.PageCount > 200 Then
                jsResourcePath = "javascript/resources/ThumbDisplay8.res.js"
            End If
        Catch
        End Try
        Dim path As String = Page.ResolveUrl("~/" + jsResourcePath)
        Return String.Format(template, path)
    End Function

#End Region

    ''' <summary>
    ''' True only when the session has Export rights and at least one audit reason is configured for
    ''' document export; Page_Load then skips the automatic PDF launch.
    ''' </summary>
    Private Function NeedsExportReason() As Boolean
        Dim theReasons As ICollection = m_Conn.GetAuditReasons(Audit.AuditEventType.ExportDocument)
        Return (m_Conn.Session.HasAllFeatureRights(FeatureRights.Export) AndAlso theReasons.Count > 0)
    End Function

    ''' <summary>
    ''' Without ViewAnnotations rights, the checkbox, its wrapper and its separator are all hidden
    ''' and the checkbox is unchecked, so annotations are not shown.
    ''' </summary>
    Private Sub CheckAnnotationPermissions(lfdoc As EntryInfo)
        Dim docRights As EntryRights = lfdoc.GetEffectiveRights()

        If Not docRights.HasFlag(EntryRights.ViewAnnotations) Then
            ShowAnnotationsCheck.Visible = False
            ShowAnnotationsCheck.Checked = False
            AnnotationsSeparator.Visible = False
            ShowAnnotationsCheckWrapper.Attributes("min-width") = 0
            ShowAnnotationsCheckWrapper.Visible = False
            ShowAnnotationsCheckWrapper.Style("display") = "none"
        End If
    End Sub

    ''' <summary>
    ''' Null or empty addresses return False without running the regex; otherwise the match decides,
    ''' and the top-level domain must be 2 to 9 letters at the end.
    ''' </summary>
    Private Function IsValidEmailAddress(address As String) As Boolean
        If String.IsNullOrEmpty(address) Then
            Return False
        Else
            Return (System.Text.RegularExpressions.Regex.IsMatch(address, "[0-9a-zA-Z]([-.\w]*[0-9a-zA-Z_+])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9}$"))
        End If
    End Function

#Region "JAVASCRIPT"

    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles MyBase.PreRender
    End Sub

    Private Function GetZoomJS() As String
        Return String.Empty
    End Function


    Private Sub LogPageViewEvent()
    End Sub

#End Region

    ''' <summary>
    ''' The inverse of EnableImageUI: it neutralises the zoom buttons, hides the annotations toggle,
    ''' and clears the ViewState flag.
    ''' </summary>
    Private Sub DisableImageUI()
        Me.ZoomOutButton.Attributes("onclick") = "return false;"
        Me.ZoomInButton.Attributes("onclick") = "return false;"
        Me.ShowAnnotationsCheck.Visible = False
        Me.ShowAnnotationsCheckWrapper.Visible = False
        Me.ImageUIEnabled = False
    End Sub


    ''' <summary>
    ''' Restores the zoom buttons and the annotations toggle before CheckAnnotationPermissions may
    ''' hide them again, so the order of these calls matters.
    ''' </summary>
    Private Sub EnableImageUI(lfdoc As EntryInfo)
        Me.ZoomOutButton.Attributes.Remove("onclick")
        Me.ZoomInButton.Attributes.Remove("onclick")
        Me.ShowAnnotationsCheck.Visible = True
        Me.ShowAnnotationsCheckWrapper.Visible = True
        CheckAnnotationPermissions(lfdoc)

        ' A null page cache is treated as a document with pages. Only an explicit count of zero
        ' triggers DocHasNoPages.
        Dim thePages As WebLinkCommon.DocumentPageCache = m_Conn.PageCache.GetPages(m_Conn, lfdoc.Id, OpenOption.None)
        If thePages IsNot Nothing AndAlso thePages.GetPageCount() = 0 Then
            DocHasNoPages()

            ' A document with no pages and no electronic file gets a text-style email button
            ' instead of the icon layout.
            If lfdoc.EntryType = EntryType.Document _
                AndAlso CType(lfdoc, DocumentInfo).ElecDocumentSize = 0 Then
                Me.SendEmailLink.Attributes("class") = "DocumentRightPanelToolbarLink TextButton"
            End If
        End If
        ImageUIEnabled = True
    End Sub

    ''' <summary>
    ''' Stored in ViewState. The first read without a stored value writes False and returns it.
    ''' </summary>
    Private Property ImageUIEnabled() As Boolean
        Get
            If (IsNothing(Me.ViewState("ImageUIEnabled"))) Then
                Me.ViewState("ImageUIEnabled") = False
            End If

            Return Me.ViewState("ImageUIEnabled")
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ImageUIEnabled") = Value
        End Set
    End Property

    Private Function GetZoomIncrement() As Integer
        Return 500
    End Function

#Region "Event Handlers"

    ''' <summary>
    ''' Opens the selected related document. A non-empty DBID is passed through GetValidDbid, and an
    ''' empty one is omitted entirely.
    ''' </summary>
    Private Sub TheRelationshipDisplay_SelectedLink(ByVal sender As System.Object, ByVal args As WebLinkControls.SelectedLinkEventArgs) Handles TheRelationshipDisplay.SelectedLink
        Dim DBID As String = Request.QueryString("DBID")

        If Len(DBID) > 0 Then
            DBID = "&dbid=" & DBID.GetValidDbid()
        End If

        ' The single-argument Redirect ends the response, so nothing after it runs.
        Response.Redirect("DocView.aspx?id=" & args.SelectedDocID & DBID)

    End Sub

    ''' <summary>
    ''' Same redirect logic as the relationship handler, for the selected document version.
    ''' </summary>
    Private Sub TheVersionDisplay_SelectedVersion(ByVal sender As System.Object, ByVal args As WebLinkControls.SelectedLinkEventArgs) Handles TheVersionDisplay.SelectedVersion
        Dim DBID As String = Request.QueryString("DBID")

        If Len(DBID) > 0 Then
            DBID = "&dbid=" & DBID.GetValidDbid()
        End If

        Response.Redirect("DocView.aspx?id=" & args.SelectedDocID & DBID)
    End Sub

    ''' <summary>
    ''' Sets the image source and swaps to hoverSrc on mouseover, restoring src on mouseout; both
    ''' URLs are written into inline script.
    ''' </summary>
    Private Sub SetImgSrc(ByRef img As HtmlControls.HtmlImage, ByVal src As String, ByVal hoverSrc As String)
        img.Src = src
        img.Attributes("onmouseover") = "this.src = '" & hoverSrc & "'"
        img.Attributes("onmouseout") = "this.src = '" & src & "'"
    End Sub

    Private Sub DisplayScale()
    End Sub

    ''' <summary>
    ''' Copies the checkbox state to the image display whenever it changes on postback.
    ''' </summary>
    Private Sub ShowAnnotationsCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShowAnnotationsCheck.CheckedChanged
        Me.TheImageDisplay.ShowAnnotations = Me.ShowAnnotationsCheck.Checked
    End Sub

    ''' <summary>
    ''' Sends the user to the folder view of the clicked breadcrumb, carrying the repository and,
    ''' when present, the preview parameters.
    ''' </summary>
    Private Sub TheBreadcrumbNavigation_ClickedBreadcrumb(ByVal sender As Object, ByVal e As WebLinkControls.ClickedBreadcrumbEventArgs) Handles TheBreadcrumbNavigation.ClickedBreadcrumb
        Dim PreviewParams As String = GetSafePreviewParam()
        If Not String.IsNullOrEmpty(PreviewParams) Then
            PreviewParams = "&" & PreviewParams
        End If

        Response.Redirect("~/Browse.aspx?id=" & e.SelectedFolderID & "&" & GetSafeDbOrRepoParam() & PreviewParams)
    End Sub

    ''' <summary>
    ''' The login destination is built from an escaped viewer-page prefix, followed by the current
    ''' id and the repository and preview parameters appended as they are.
    ''' </summary>
    Private Sub RedirectToLogin()
        Dim PreviewParams As String = GetSafePreviewParam()
        If Not String.IsNullOrEmpty(PreviewParams) Then
            PreviewParams = "&" & PreviewParams
        End If
        Server.Transfer("Login.aspx?dest=" & System.Uri.EscapeDataString("DocView.aspx?id=") & Request.QueryString("id") & "&" & GetSafeDbOrRepoParam() & PreviewParams)
    End Sub

    ''' <summary>
    ''' A lost connection on the page toolbar sends the user to sign in with this document as the
    ''' destination.
    ''' </summary>
    Private Sub ThePageNumberToolbar_Disconnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles ThePageNumberToolbar.Disconnected
        RedirectToLogin()
    End Sub

    ''' <summary>
    ''' An invalid document reported by the toolbar goes back to the browse page without any
    ''' parameters.
    ''' </summary>
    Private Sub ThePageNumberToolbar_InvalidDocument(ByVal sender As Object, ByVal e As System.EventArgs) Handles ThePageNumberToolbar.InvalidDocument
        Response.Redirect("Browse.aspx")
    End Sub

#End Region

#Region "PROPERTIES"

    ''' <summary>
    ''' Persisted in ViewState so the page title can be rebuilt on postbacks; it is Nothing until
    ''' the first load sets it.
    ''' </summary>
    Private Property EntryName() As String
        Get
            Return ViewState("EntryName")
        End Get
        Set(ByVal Value As String)
            ViewState("EntryName") = Value
        End Set
    End Property

#End Region

#Region "PUBLIC"

    ''' <summary>
    ''' Builds five quoted arguments with an empty third slot, for example "'zo','zi','','pf','wf'"
    ''' from the four link client IDs.
    ''' </summary>
    Public Function GetZoomConstructorArgs() As String
        Dim emptyString As String = String.Empty
        Return emptyString + "'" + Me.ZoomOutLink.ClientID + "'" + _
            ",'" + Me.ZoomInLink.ClientID + "'" + _
            ",''" + _
            ",'" + Me.ZoomPageFitLink.ClientID + "'" + _
            ",'" + Me.ZoomWidthFitLink.ClientID + "'"
    End Function

    ''' <summary>
    ''' A numeric id is emitted as a bare number, for example "42" gives 42. Anything else becomes a
    ''' quoted, JavaScript-encoded string. The display name is JavaScript-encoded inside single
    ''' quotes.
    ''' </summary>
    Public Function GetAnalyticsConstructorArgs() As String
        Dim emptyString As String = String.Empty
        Dim idParam As String = Request.QueryString("id")
        Dim entryId As Integer
        Dim idArg As String
        If Integer.TryParse(idParam, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, entryId) Then
            idArg = entryId.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Else
            idArg = System.Web.HttpUtility.JavaScriptStringEncode(idParam, True)
        End If
        Return emptyString + "'" + System.Web.HttpUtility.JavaScriptStringEncode(m_Conn.DisplayName) + "'" + _
            "," + idArg
    End Function

    ''' <summary>
    ''' Wraps the localised lost-connection message in double quotes for use as a script argument.
    ''' </summary>
    Public Function GetConnectionErrConstructorArgs() As String
        Dim emptyString As String = String.Empty
        Return emptyString + """" + m_strings.GetString("STR_LOST_CONNECTION_MSG") + """"
    End Function

#End Region

End Class
