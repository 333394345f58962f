' Builds the client-side settings for the search page. Page_Load first checks the search feature
' right and sends users without it to the home page. It then reads the virtual directory settings
' for the connected repository's account and copies them into private fields. It packs those
' fields, with the logo source and repository names, into a Params object, which is serialized to
' JSON and exposed through Str_JSON. Browsers whose first preferred language is Arabic get
' right-to-left attributes on the page element, and the base Page_Load runs last.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Obnevio.RepositoryAccess
Imports WLConfigUtility
Imports WebLinkControls

Partial Public Class CustomSearch
    Inherits Connected

    Private _mainLogoSrc As String = ""
    Private _vdirName As String = ""

    Protected Overrides Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        CheckConnection()
        Try
            'Feature Check Validation
            If Not CheckSearchFeatureRight() Then
                ' Response.Redirect ends the request by raising ThreadAbortException, which the
                ' When filter on the Catch below lets pass instead of logging it and transferring
                ' to the error page.
                Response.Redirect(GetHomePageUrl())
                Exit Sub
            End If
        Catch ex As Exception When Not TypeOf ex Is System.Threading.ThreadAbortException
            ' Any exception from the rights check is logged and the error page is shown, so the
            ' base Page_Load at the end does not run.
            Logger.WriteLogEntry(ex, WLLogLevel.Error)
            Server.Transfer("Error.aspx")
            Exit Sub
        End Try

        Dim repoName As String
        Dim dbOrRepoParam As String
        Dim customizationHelper As CustomizationHelper
        Dim vDir As WLVirtualDirectory = Nothing
        Try
            repoName = m_Conn.Name
            dbOrRepoParam = m_Conn.DbOrRepoParam
            customizationHelper = m_customizationHelper

            _mainLogoSrc = customizationHelper.GetMainLogoSrc()
            _vdirName = WLConfigHelper.GetVirtualDirectoryName()
            ' The account id is derived from the repository name, and TryGetWLVirtualDirectory
            ' fills vDir by reference with the settings of the current virtual directory.
            WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(repoName)).TryGetWLVirtualDirectory(_vdirName, vDir)
            ' Email counts as configured only when it is enabled and an SMTP server is set, so
            ' EnableEmail True with an empty SMTPServer gives False.
            _emailConfigured = vDir.EnableEmail And Not String.IsNullOrEmpty(vDir.SMTPServer)
            _showMyWeblink = vDir.ShowPreferencesLink
            _hasExportRights = m_Conn.Session.HasAllFeatureRights(FeatureRights.ExportDocuments)
            _showSearchLink = vDir.ShowSearchLink
            _showBrowseLink = vDir.ShowBrowseLink
            _showHomeLink = vDir.ShowHomeLink
            _displayBreadcrumbs = If(vDir.ShowDocViewBreadcrumb, True, False)
            _displaySearchResultsGrid = vDir.EnableSearchGridView
            ' hasSearchRights, generalSearchOptions and hasPrintRights are not assigned here, so
            ' they serialize with their defaults (False or null). isCloud is not declared on
            ' Params, so it comes from the inherited PageParams.
            Dim vDirSettings As New Params() With {
                .mainLogoSrc = _mainLogoSrc,
                .vdirName = _vdirName,
                .emailConfigured = _emailConfigured,
                .hasExportRights = _hasExportRights,
                .showBrowseLink = _showBrowseLink,
                .showSearchLink = _showSearchLink,
                .showMyWeblink = _showMyWeblink,
                .showHomeLink = _showHomeLink,
                .displaySearchResultsGrid = _displaySearchResultsGrid,
                .repoName = repoName,
                .dbidRepoName = dbOrRepoParam,
                .displayBreadcrumbs = _displayBreadcrumbs,
                .isCloud = WLConfigHelper.CloudMode
            }
            Dim json As New System.Web.Script.Serialization.JavaScriptSerializer
            ' JavaScriptSerializer names each JSON key after the public property, so client script
            ' sees keys such as showHomeLink and dbidRepoName spelled exactly as in Params.
            strJSON = json.Serialize(vDirSettings)
        Catch ex As Exception
            Logger.WriteLogEntry(ex, WLLogLevel.Error)
            Server.Transfer("Error.aspx")
        End Try

        ' Only the first preferred language is checked, by its first two characters: "ar-SA" gives
        ' "ar" and switches the page to right-to-left.
        If Not Request.UserLanguages Is Nothing AndAlso Mid(Request.UserLanguages(0), 1, 2).Equals("ar") Then
            customPage.Attributes.Add("class", "rtl")
            customPage.Attributes.Add("dir", "rtl")
        End If
        MyBase.Page_Load(sender, e)
    End Sub

    ''' <summary>
    ''' Returns False only when a session exists, it lacks the SearchRepository right and cloud mode
    ''' is off. With no session, or in cloud mode, it returns True.
    ''' </summary>
    Protected Function CheckSearchFeatureRight() As Boolean
        'Feature Check Validation
        If Not IsNothing(m_Conn.Session) Then
            If Not m_Conn.Session.HasAllFeatureRights(FeatureRights.SearchRepository) And Not WLConnectionManager.CloudMode Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Holds the JSON built in Page_Load; it stays Nothing if the request ends before
    ''' serialization.
    ''' </summary>
    Public Property Str_JSON As String
        Get
            Return strJSON
        End Get
        Private Set(value As String)
            strJSON = value
        End Set
    End Property
    Private _emailConfigured As Boolean
    Private _hasExportRights As Boolean
    Private _showBrowseLink As Boolean
    Private _showSearchLink As Boolean
    Private _showMyWeblink As Boolean
    Private _showHomeLink As Boolean
    Private _displaySearchResultsGrid As Boolean
    Private _displayBreadcrumbs As Boolean
    Private strJSON As String

    Public Class Params
        Inherits Connected.PageParams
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
        Public Property hasPrintRights As Boolean
        Public Property displayBreadcrumbs As Boolean
    End Class

End Class
