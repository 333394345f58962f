Imports System.Web
Imports System.Web.HttpContext

Imports WebLinkControls.WLConnectionManager
Imports WebLinkControls.WLConnection

Imports WLConfigUtility
Imports WebLinkControls.WLSession
Imports WebLinkControls
Imports WebLinkControls.Media
Imports System.Web.Script.Serialization


Partial Public Class DocViewer
    Inherits Connected

    ''' <summary>
    ''' Page_Load fills these fields and then copies them into Params for serialization.
    ''' </summary>
    Private _mainLogoSrc As String = ""
    Private _vdirName As String = ""
    Private _showHomeLink As Boolean
    Private _showMyWeblink As Boolean
    Private _emailConfigured As Boolean
    Private _hasExportRights As Boolean
    Private _hasPrintRights As Boolean
    Private _mediaParameters As MediaParameters 'If populated, means we have media to play.
    Private _preferPdf As Boolean

#Region "page-level parameters"

    ''' <summary>
    ''' JavaScriptSerializer turns this object into Str_JSON, using the property names exactly as
    ''' spelled as JSON keys. Properties that Page_Load never sets serialize as false or null. The
    ''' isCloud value set at construction is inherited from PageParams.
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
        Public Property hasPrintRights As Boolean
        Public Property needsExportReason As Boolean
        Public Property mediaParameters As MediaParameters
        Public Property preferPdf As Boolean

    End Class

    ''' <summary>
    ''' This stays Nothing, and serializes as null, unless a supported media entry was found.
    ''' </summary>
    Public Class MediaParameters
        Public Property name As String
        Public Property targetId As String 'entry id.
        Public Property mediaHandlerId As String 'url for media handler.
        Public Property mediaMimeType As String 'Mime type.

    End Class

#End Region

    Protected Overrides Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim currentEntry As Obnevio.RepositoryAccess.EntryInfo
        Dim entryRights As Obnevio.RepositoryAccess.EntryRights

        ' The connection is checked before m_Conn is used below.
        CheckConnection()

        'On the off chance someone calls this page without an id,
        'querying m_conn.OpenEntries.GetEntry("")
        'returns the current folder, so you can have a doc viewer
        'on a folder, which probably is not what we want

        'Attempt to open the lock, so that we can see if what we are trying to browse is a folder, document, shortcut, etc.

        Dim idFromQuery As String = Request.QueryString("id")

        Try
            ' Shortcuts resolve to their target, so the rights check applies to the target. A
            ' non-numeric id throws in Convert.ToInt32, and the general handler at the end sends
            ' the user to Error.aspx.
            currentEntry = (m_Conn.OpenEntries.GetEntry(Convert.ToInt32(idFromQuery), OpenOption.Read, ShortcutOption.ResolveToTarget))
            entryRights = currentEntry.GetEffectiveRights()

            ' Without Read rights, the session error message shows the entry name to the user. The
            ' thrown message, with the id and user name, is only logged by the general handler.
            If Not entryRights.HasFlag(Obnevio.RepositoryAccess.EntryRights.Read) Then
                Dim msg = String.Format(m_strings.GetString("STR_ENTRY_PERMISSION_DENIED"), currentEntry.Name)
                WLSession.GetSessionObject(Session).ConnectionManager.ErrorMsg = msg
                Throw New Exception(String.Format(m_strings.GetString("STR_ENTRY_PERMISSION_DENIED"), currentEntry.Id) _
                                    & " User (" & m_Conn.Session.UserName & ") does not have the read permissions on the entry.")
            End If

            'media should display if not error, so we'll set it up here.
            Dim repoName As String = m_Conn.Name
            Dim mediaId As String = Request.QueryString("mediaid")
            ' The mediaid value is honored only when media streaming is allowed. Any failure in
            ' parsing or lookup is swallowed and leaves _mediaParameters as Nothing, so the
            ' document still displays.
            If Not IsNothing(mediaId) AndAlso GlobalUserSettings.GetAllowMediaStreaming(Request) Then
                Try
                    Dim mediaEntryId As Integer = Convert.ToInt32(mediaId)
                    Dim mediaEntry = m_Conn.OpenEntries.GetEntry(mediaEntryId, OpenOption.Read, ShortcutOption.ResolveToTarget)
                    Dim efileInfo = GetEFileInfo(mediaEntryId, m_Conn)
                    ' An unsupported extension also leaves _mediaParameters as Nothing.
                    If Media.MediaHelper.IsSupportedMediaExtension(efileInfo.Extension) Then
                        _mediaParameters = New MediaParameters With {.name = mediaEntry.Name,
                                                                     .mediaHandlerId = MediaHelper.GetMediaHandlerUrl(mediaEntry.Id),
                                                                     .mediaMimeType = efileInfo.MimeType,
                                                                     .targetId = mediaEntry.Id
                                                                    }
                    End If
                Catch ex As Exception
                    'no media display.
                End Try
            End If

            Dim viewerParams As DocViewer.Params
            Dim nameCustHelper As WLConfigUtility.CustomizationHelper = Me.m_customizationHelper
            _vdirName = WLConfigHelper.GetVirtualDirectoryName
            _mainLogoSrc = nameCustHelper.GetMainLogoSrc()
            Dim vdirProperty As WLVirtualDirectory
            ' vdirProperty is filled through the ByRef argument of TryGetWLVirtualDirectory.
            WLConfigHelper.GetConfiguration(GetAccountId(repoName)).TryGetWLVirtualDirectory(_vdirName, vdirProperty)

            ' Email counts as configured only when it is enabled and an SMTP server name is
            ' present.
            _emailConfigured = vdirProperty.EnableEmail And (Not String.IsNullOrEmpty(vdirProperty.SMTPServer))

            _showHomeLink = vdirProperty.ShowHomeLink
            _showMyWeblink = vdirProperty.ShowPreferencesLink

            ' Export and print flags come from the session's feature rights, not from the entry's
            ' rights.
            _hasExportRights = m_Conn.Session.HasAllFeatureRights(Obnevio.RepositoryAccess.FeatureRights.ExportDocuments)
            _hasPrintRights = m_Conn.Session.HasAllFeatureRights(Obnevio.RepositoryAccess.FeatureRights.PrintDocuments)
            _preferPdf = WebLinkControls.UserSettings.GetUserSettings(m_Conn).PreferEdocOnPDFDownload

            viewerParams = New DocViewer.Params With {
               .mainLogoSrc = _mainLogoSrc,
                .vdirName = _vdirName,
                .emailConfigured = _emailConfigured,
                .hasExportRights = _hasExportRights,
                .showHomeLink = _showHomeLink,
                .showMyWeblink = _showMyWeblink,
                .repoName = repoName,
                .hasPrintRights = _hasPrintRights,
                .needsExportReason = NeedsExportReason(),
                .mediaParameters = _mediaParameters,
                .preferPdf = _preferPdf,
                .isCloud = WLConfigHelper.CloudMode
            }

            Dim js As New JavaScriptSerializer

            ' The JSON is kept in strJSON and exposed read-only through Str_JSON.
            strJSON = js.Serialize(viewerParams)

        Catch ex As Obnevio.RepositoryAccess.ObnevioRepositoryException
            LogError(5, 0, ex)
            Try
                Try
                    WLSession.GetSessionObject(Session).ConnectionManager.ErrorMsg = ex.Message
                Catch

                End Try
            Finally
                ' Server.Transfer ends the current request, so the language check and the base
                ' Page_Load do not run on this path.
                Server.Transfer("Error.aspx")
            End Try
        Catch ex As Exception
            LogError(5, 0, ex)
            Server.Transfer("Error.aspx")
        End Try

        ' Only the first preferred language is checked. For example, "ar-SA" gives "ar" from Mid
        ' and switches the page to right-to-left.
        If Not Request.UserLanguages Is Nothing Then
            If Mid(Request.UserLanguages(0), 1, 2).Equals("ar") Then
                docPage.Attributes.Add("class", "rtl")
                docPage.Attributes.Add("dir", "rtl")
            End If
        End If

        ' The base handler runs last, after strJSON and the direction attributes are set.
        MyBase.Page_Load(sender, e)
    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        CrawlerPreRender.CurrentPage = "DocView"
        ' Any raw URL containing "Page1" is redirected to DocView.aspx. The dbid, id and page
        ' values are carried over escaped, with a missing value becoming an empty string.
        If Request.RawUrl.Contains("Page1") Then
            Response.Redirect("~/DocView.aspx?dbid=" & Uri.EscapeDataString(If(Request.QueryString("dbid"), "")) & "&id=" & Uri.EscapeDataString(If(Request.QueryString("id"), "")) & "&page=" & Uri.EscapeDataString(If(Request.QueryString("page"), "")))
        End If
    End Sub

    ''' <summary>
    ''' Returns true only when the user holds the export feature right and at least one audit reason
    ''' is defined for the export event.
    ''' </summary>
    Private Function NeedsExportReason() As Boolean
        Dim auditReasons As ICollection = m_Conn.GetAuditReasons(Obnevio.RepositoryAccess.Audit.AuditEventType.ExportDocument)
        Return (m_Conn.Session.HasAllFeatureRights(Obnevio.RepositoryAccess.FeatureRights.ExportDocuments) AndAlso auditReasons.Count > 0)
    End Function

    Private strJSON As String

    Public Property Str_JSON As String
        Get
            Return strJSON
        End Get
        Private Set(value As String)
            strJSON = value
        End Set
    End Property
End Class
