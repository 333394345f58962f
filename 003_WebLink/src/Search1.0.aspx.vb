' Serves the search page: after confirming the user may search, it makes sure the URL names a
' repository, gathers display and permission settings from the virtual directory configuration and
' the connection, and serializes them into JSON that is exposed through Str_JSON. Redirects end
' the request early, while any other failure is logged and the request is handed to Error.aspx.
' Arabic browsers get right-to-left layout. The base Page_Load runs last and adds the nonce-based
' security header.
Imports WebLinkControls
Imports WebLinkCommon
Imports WLConfigUtility
Imports Obnevio.RepositoryAccess
Imports System.Web.Script.Serialization

Partial Public Class Search10
    Inherits Connected
    Private _mainLogoSrc As String = ""
    Private _vdirName As String = ""
    Private _showBrowseLink As Boolean
    Private _showHomeLink As Boolean
    Private _showMyWeblink As Boolean
    Private _emailConfigured As Boolean
    Private _hasExportRights As Boolean
    Private _displaySearchResultsGrid As Boolean
    Private _generalSearchOptions As String
    Private _displayBreadcrumbs As Boolean
    Private _hasRecordsManagement As Boolean
    Private strJSON As String

    Protected Overrides Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckConnection()
        Try
            ' A user without the Search right is sent to the home page before any settings are
            ' read.
            If Not CheckSearchFeatureRight() Then
                Response.Redirect(GetHomePageUrl())
                Exit Sub
            End If

            ' store connection info to be reused for subsequent visits.
            Dim name As String = m_Conn.Name
            Dim dbOrRepoParam As String = m_Conn.DbOrRepoParam

            ' check the initial load
            If (String.IsNullOrEmpty(Request.QueryString.Item("repo")) AndAlso String.IsNullOrEmpty(Request.QueryString.Item("dbid"))) Then
                ' add repo name to the address directly to generate a bookmark or shortcut.
                Dim newUrl As String = Request.Url.ToString()
                ' Other query parameters are already present, so the repository parameter is
                ' appended. For example, "Search.aspx?x=1" becomes "Search.aspx?x=1&" followed by
                ' dbOrRepoParam.
                If Request.QueryString.Keys.Count > 0 Then
                    newUrl &= "&" & dbOrRepoParam
                Else
                    ' With no query string at all, the repository parameter starts one.
                    newUrl &= "?" & dbOrRepoParam
                End If

                ' reload itself with repo name
                Response.Redirect(newUrl)
            End If

            Dim custHelper As CustomizationHelper = m_customizationHelper

            _vdirName = WLConfigHelper.GetVirtualDirectoryName()
            _mainLogoSrc = custHelper.GetMainLogoSrc()

            ' retrieve the virtual directory settings from the configuration
            Dim wlVdir As WLVirtualDirectory = Nothing
            ' If no entry matches _vdirName, wlVdir stays Nothing and the reads below throw, which
            ' the general handler turns into a logged error and Error.aspx.
            WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(name)).TryGetWLVirtualDirectory(_vdirName, wlVdir)

            ' Email counts as configured only when it is enabled and an SMTP server name is set.
            _emailConfigured = wlVdir.EnableEmail And Not String.IsNullOrEmpty(wlVdir.SMTPServer)
            _showHomeLink = wlVdir.ShowHomeLink
            _showMyWeblink = wlVdir.ShowPreferencesLink
            _showBrowseLink = wlVdir.ShowBrowseLink
            _hasExportRights = m_Conn.Session.HasAllFeatureRights(FeatureRights.ExportDocuments)
            _displaySearchResultsGrid = wlVdir.EnableSearchGridView
            _displayBreadcrumbs = If(wlVdir.ShowDocViewBreadcrumb, True, False)
            ' Records management is detected from the server's feature list, not from the virtual
            ' directory settings.
            _hasRecordsManagement = m_Conn.Server.Features.Contains("Records Management")

            Dim params = New Params With {
                .mainLogoSrc = _mainLogoSrc,
                .vdirName = _vdirName,
                .emailConfigured = _emailConfigured,
                .hasExportRights = _hasExportRights,
                .showBrowseLink = _showBrowseLink,
                .showHomeLink = _showHomeLink,
                .showMyWeblink = _showMyWeblink,
                .displaySearchResultsGrid = _displaySearchResultsGrid,
                .repoName = name,
                .dbidRepoName = dbOrRepoParam,
                .displayBreadcrumbs = _displayBreadcrumbs,
                .hasRecordsManagement = _hasRecordsManagement,
                .isCloud = WLConfigHelper.CloudMode
            }

            ' Serialize params with JavaScriptSerializer
            Dim JSON As New JavaScriptSerializer()
            ' The page reads this JSON through Str_JSON. It stays Nothing if an exception occurs
            ' before this line.
            strJSON = JSON.Serialize(params)
        Catch ex As System.Threading.ThreadAbortException
            ' Response.Redirect ends the request by aborting the thread; let it pass through.
            Throw
        Catch ex As Exception
            ' Any other failure is logged as fatal and the request moves to the error page.
            WLConnection.LogError(WLLogLevel.Fatal, 0, ex)
            Server.Transfer("Error.aspx")
        End Try

        If Request.UserLanguages IsNot Nothing Then
            ' Only the browser's first preferred language is checked. For example, "ar-SA" gives
            ' "ar", which turns on right-to-left layout.
            If Mid(Request.UserLanguages(0), 1, 2).Equals("ar") Then ' The first two characters represent the language code
                searchPage.Attributes.Add("class", "rtl")
                searchPage.Attributes.Add("dir", "rtl")
            End If
        End If

        ' Runs after the settings are built, so the base class adds the Content-Security-Policy
        ' header last.
        MyBase.Page_Load(sender, e)
    End Sub

    Protected Function CheckSearchFeatureRight() As Boolean
        ' Returns False only when a session exists, it lacks the Search right and cloud mode is
        ' off. A missing session or cloud mode always allows search.
        If (Not IsNothing(m_Conn.Session) AndAlso (Not m_Conn.Session.HasAllFeatureRights(FeatureRights.Search) And Not WLConnectionManager.CloudMode)) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Property Str_JSON() As String
        Get
            Return strJSON
        End Get
        Private Set(ByVal Value As String)
            strJSON = Value
        End Set
    End Property

    ''' <summary>
    ''' Defines the shape of the serialized JSON. The properties not set in Page_Load serialize as
    ''' False or null.
    ''' </summary>
    Public Class Params
        Inherits PageParams
        Public Property mainLogoSrc As String
        Public Property vdirName As String
        Public Property hasSearchRights As Boolean
        Public Property emailConfigured As Boolean
        Public Property hasExportRights As Boolean
        Public Property showBrowseLink As Boolean
        Public Property showHomeLink As Boolean
        Public Property showMyWeblink As Boolean
        Public Property showSearchLink As Boolean
        Public Property displaySearchResultsGrid As Boolean
        Public Property generalSearchOptions As String
        Public Property repoName As String
        Public Property dbidRepoName As String
        Public Property displayBreadcrumbs As Boolean
        Public Property hasRecordsManagement As Boolean
    End Class
End Class
