' Builds the welcome page for a connected session. Each load checks the connection, picks either
' the grid or the list results browser, gives the bookmark, search and results controls the same
' connection, and applies customization settings for visibility, logos and text. Link text, link
' targets and search columns are set only on the first request, not on postbacks. When the search
' control raises a new search, the handler shows the chosen browser and passes it the search.
' MySearchResultsBrowser is shared state that Page_Load must set before that event fires.
Imports WebLinkControls.WLConnectionManager
Imports Obnevio.RepositoryAccess
Imports WLConfigUtility
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.ClientScriptManager
Imports System.Web
Imports System.Web.HttpContext
Imports WebLinkControls
Imports WebLinkCommon

Partial Public Class Welcome9
    Inherits WebLink.Connected

    Protected WelcomeTitleStr As String = ""
    Protected WelcomeTextStr As String = ""
    Protected OSBit As Integer
    Protected RunningBit As Integer

    Private WithEvents MySearchResultsBrowser As WebLinkControls.ISearchResultsBrowser

    Protected Shadows Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' If CheckConnection throws, the load ends at once and none of the setup below runs.
        Try
            CheckConnection()
        Catch
            Exit Sub
        End Try

        ' Each field holds 64 when the check is true and 32 otherwise.
        OSBit = IIf(Language.Is64BitOS, 64, 32)
        RunningBit = IIf(Language.IsRunningAs64Bit, 64, 32)
        Dim strCSSFile As String
        strCSSFile = GetStyleSheetDeclaration()
        ' The stylesheet declaration goes into the page head on every request, postbacks included.
        Me.Page.Header.Controls.Add(New LiteralControl(strCSSFile))

        'Set our SearchResultBrowser object based on what is being displayed currently
        If TheSearchResultsBrowserGrid.Enabled Then
            MySearchResultsBrowser = TheSearchResultsBrowserGrid
            TheSearchResults.Visible = False
        Else
            MySearchResultsBrowser = TheSearchResults
            TheSearchResultsBrowserGrid.Visible = False
        End If

        ' MySearchResultsBrowser must already be chosen above, or this line would set the
        ' connection on Nothing.
        Bookmarks.Connection = m_Conn
        Search.Connection = m_Conn
        MySearchResultsBrowser.Connection = m_Conn


        'This block in structured so that we maximize the length of the bookmarks list
        'for different possibilities of what is visible on this page
        If MySearchResultsBrowser.Visible = True Then
            SearchResultsDiv.Visible = True
        Else
            SearchResultsDiv.Visible = False
        End If
        SearchFormDiv.Visible = Not m_customizationHelper.GetHideWelcomeSearch()

        ' The search option can only be turned off here, never on: it stays true only if it was
        ' already true and the page is in cloud mode or the session has the browse-repository
        ' right.
        NavigationControl.ShowSearch = NavigationControl.ShowSearch And (CloudMode() Or m_Conn.Session.HasAllFeatureRights(FeatureRights.BrowseRepository))

        WelcomeIcon.Alt = m_strings.GetString("STR_WELCOME_TO_OBNEVIO_WEBLINK")

        ' The native viewers are used unless the user's settings say to open these files as
        ' documents.
        TheSearchResultsBrowserGrid.UseNativeViewerEdoc = Not GlobalUserSettings.GetOpenEdocAsDoc(m_Conn, Request)
        TheSearchResultsBrowserGrid.UseNativeViewerPdf = Not GlobalUserSettings.GetOpenPdfAsDoc(m_Conn, Request)

        If Not IsPostBack Then

            PrefsLink.InnerText = m_strings.GetString("STR_MY_WEBLINK")


            AboutLink.InnerText = m_strings.GetString("STR_ABOUT")
            SetUpAboutLinkScript(AboutLink)

            LogoffLink.InnerText = m_strings.GetString("STR_LOGOUT")

            If AnonymousAcsAuth Then
                TopRightLinks.Attributes("Class") = TopRightLinks.Attributes("Class") & " HideLogoff"
            End If

            Dim vDir As WLVirtualDirectory = Nothing
            ' If the lookup finds nothing, vDir stays Nothing and the preferences link stays
            ' shown.
            WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_Conn.Name)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), vDir)
            If Not IsNothing(vDir) AndAlso Not vDir.ShowPreferencesLink Then
                TopRightLinks.Attributes("Class") = TopRightLinks.Attributes("Class") & " HidePreferences"
            End If

            Dim dbOrRepoParam As String = GetSafeDbOrRepoParam()
            Dim previewQueryString As String = GetSafePreviewParam()

            ' The separator is added only when a preview parameter exists, so a link never ends
            ' with a stray "&".
            If (Not String.IsNullOrEmpty(previewQueryString)) Then
                previewQueryString = "&" + previewQueryString
            End If

            LogoffLink.HRef = "Login.aspx?showlogin=yes&" & dbOrRepoParam & previewQueryString
            PrefsLink.HRef = "MyWebLink.aspx?" & dbOrRepoParam & previewQueryString

            HelpLink10.InnerText = m_strings.GetString("STR_HELP")

            WelcomeIcon.Src = m_customizationHelper.GetWelcomeLogoSrc()
            WelcomeBanner.Src = m_customizationHelper.GetBannerBgSrc()

            ' Columns come from the saved "SearchColumns" selection. The browser then stays hidden
            ' until a search is raised.
            MySearchResultsBrowser.Columns = WebLinkControls.ColumnSelect8.GetSelectedColumns(Page, m_Conn, "SearchColumns", Nothing)
            MySearchResultsBrowser.Visible = False

        End If

        WelcomeTitleStr = m_customizationHelper.GetCustomTitle(m_strings.GetString("DEFAULT_WELCOME_TITLE"))
        ' Line feeds become <br/> so the custom text keeps its line breaks in HTML, for example
        ' "A" & vbLf & "B" becomes "A<br/>B".
        WelcomeTextStr = m_customizationHelper.GetCustomWelcomeText(m_strings.GetString("DEFAULT_WELCOME_TEXT")).Replace(vbLf, "<br/>")

        ' Get the Powered by text from resource.
        PoweredByText.InnerHtml = m_strings.GetString("STR_POWERED_BY_HTML")
    End Sub

    ''' <summary>
    ''' This handles the search control's event, which runs after Page_Load, so
    ''' MySearchResultsBrowser is already set here.
    ''' </summary>
    Protected Sub NewSearch(theSearch As Obnevio.RepositoryAccess.Search) Handles Search.NewSearch
        MySearchResultsBrowser.Visible = True
        SearchResultsDiv.Visible = True
        MySearchResultsBrowser.Search = theSearch
        ' Set through the style collection so inline styles set earlier stay; a later search sets it again.
        WelcomePageMainContent.Style("bottom") = "55px"
    End Sub

End Class
