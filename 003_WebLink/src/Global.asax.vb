' Handles the application, session and request lifecycle events of the web application. At start
' it turns LFDS sign-in on or off from the virtual directory settings. It then either logs out
' sessions left abandoned or, in persistent storage mode, schedules a shared timer whose callback
' expires and flushes sessions, and it starts background session monitoring and ping listening.
' Each request may be sent to the unsupported-browser page, moved to https, or mapped from a
' file-less document, folder or download URL onto the page or handler that serves it. After each
' handler, crawler sessions are closed by CleanUp, which the federated logout module also calls,
' and listed cookies are marked secure and HTTP-only at the end of the request.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Web
Imports System.Web.Security
Imports System.Web.SessionState
Imports System.ComponentModel
Imports System.IdentityModel.Services
Imports System.Security.Cryptography
Imports System.IdentityModel.Selectors
Imports System.IdentityModel.Tokens
Imports System.Security.Cryptography.X509Certificates
Imports WebLinkControls
Imports WLConfigUtility
Imports Web.Util.FederatedAuthentication
Imports System.Web.Configuration
Imports System.IO.Compression
Imports System.Threading
Imports Obnevio.WebAccess.WebStorage

#Region "Application Class"
Public Class [Global]
    Inherits System.Web.HttpApplication

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Invokes a member by name on ObjectRef, or on ObjType when ObjectRef is Nothing, which lets
    ''' shared members be reached. Method uses reflection on the runtime type of ObjectRef when
    ''' there is one, Set and Get go through Visual Basic late binding, and any other call type does
    ''' nothing and returns Nothing. Application_Start uses the Get form with no object to read the
    ''' shared Instance of ConfigurationData.
    ''' </summary>
    Public Function CallByName(ByVal ObjectRef As Object, ByVal ObjType As System.Type, ByVal ProcName As String, ByVal UseCallType As CallType, ByVal arg() As Object) As Object
        Dim result As Object
        Select Case UseCallType
            Case CallType.Method
                Dim targetType As System.Type
                If ObjectRef Is Nothing Then
                    targetType = ObjType
                Else
                    targetType = ObjectRef.GetType()
                End If
                result = targetType.GetMethod(ProcName).Invoke(ObjectRef, arg)
            Case CallType.Set
                Microsoft.VisualBasic.CompilerServices.LateBinding.LateSet(ObjectRef, ObjType, ProcName, arg, Nothing)
                result = Nothing
            Case CallType.Get
                result = Microsoft.VisualBasic.CompilerServices.LateBinding.LateGet(ObjectRef, ObjType, ProcName, arg, Nothing, Nothing)
            Case Else
                result = Nothing
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Starts a timer to expire sessions. This occurs every 5 minutes,
    ''' and the initial delay is set to a random number between 30 and
    ''' 60 seconds. All these values are there to guarantee that we
    ''' won't schedule repetitive, time-consuming tasks at the same time
    ''' when a large number of WebLink IIS instances are hosted in each server.
    ''' </summary>
    Public Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        WebLinkControls.WebLinkApplication.Start()
        ConfigurationData.EnableHKCURegistryKeyWrite = True

        Try
            ' Any failure reading the global settings is swallowed, and the list keeps only its
            ' four default pages.
            If CType(CType(CallByName(Nothing, GetType(ConfigurationData), "Instance", CallType.Get, Nothing), ConfigurationData), IConfigurationData).GlobalSettings.DisableGzipOnEdocDownload Then
                GZIP_EXCEPTIONS.Add("ElectronicFile.aspx")
            End If
        Catch ex As Exception
            ' Do not display error
        End Try

        Try
            Dim wlVirtualDirectory As WLVirtualDirectory = Nothing
            ' LFDS settings are only touched outside cloud mode and when this virtual directory's
            ' settings are found; otherwise the web.config authentication mode is left as it is.
            If WebLinkControls.WLConnectionManager.CloudMode = False AndAlso WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), wlVirtualDirectory) Then
                If Not wlVirtualDirectory Is Nothing AndAlso wlVirtualDirectory.LFDSEnabled Then
                    ' These run in turn: authentication mode None is set first, the license's
                    ' signing key is trusted next, and the issuer and realm come last, with the
                    ' directory's server URL used as the realm.
                    LFDSHelper.EnableLFDSConfigurations()
                    LFDSHelper.AddLFDSSigningKeyFromLicenseFile()
                    LFDSHelper.SetLFDSConfigurations(wlVirtualDirectory.ServerURL)
                ElseIf Not wlVirtualDirectory Is Nothing AndAlso Not wlVirtualDirectory.LFDSEnabled Then
                    ' Turning LFDS off puts web.config back to Windows authentication and expires
                    ' the federation cookie.
                    LFDSHelper.DisableLFDSConfigurations()
                End If
            End If
        Catch ex As Exception
            Logger.WriteLogEntry(ex, WLLogLevel.Normal)
        End Try

        Dim random As New Random()
        ' Random.Next() is never negative, so Mod 30 gives 0 to 29 and the first tick falls 30 to
        ' 59 seconds after start; for example Next() = 1000 gives 1000 Mod 30 = 10, so 40 seconds.
        Dim dueTime As TimeSpan = TimeSpan.FromSeconds(30 + random.Next() Mod 30)
        Dim period As System.TimeSpan = TimeSpan.FromMinutes(5)
        Try
            ' Without persistent storage no timer is scheduled; instead the sessions recorded as
            ' abandoned are popped, and each one is logged out once at start.
            If Not Obnevio.WebAccess.WebStorage.WebStorageUtil.PersistentStorageMode() Then
                Dim abandonedSessions = WLSession.PopAbandonedSessions()
                For Each abandonedSession As String In abandonedSessions
                    WLSession.LogoutSession(abandonedSession)
                Next
            Else
                ' If the shared timer already exists, it is rescheduled rather than replaced, so
                ' only one timer ever runs the callback.
                If ExpireSessionsTimer Is Nothing Then
                    ' The due time and period are passed as milliseconds: 30000 to 59000, then
                    ' every 300000.
                    ExpireSessionsTimer = New System.Threading.Timer(AddressOf ExpireSessionsCallback, Nothing, CType(dueTime.TotalMilliseconds, Integer), CType(period.TotalMilliseconds, Integer))
                Else
                    ExpireSessionsTimer.Change(dueTime, period)
                End If
            End If
        Catch ex As Exception
            Logger.WriteLogEntry(ex, WLLogLevel.Normal)
        End Try
        Try
            ' MonitorSessions runs on a new thread that is started and not kept; if it fails to
            ' start, the failure is logged and startup goes on.
            Dim expireSessionThread As New Thread(AddressOf SessionExpirationThread.MonitorSessions)
            expireSessionThread.Start()
        Catch ex As Exception
            Logger.WriteLogEntry(ex, WLLogLevel.Normal)
        End Try
        Logger.SourceName = Logger.WEBLINK_SOURCE_NAME
        Performance.PerformanceMonitor.InitializePerformanceMonitor()

        ' Start listening for UntrackedSessionPing messages.
        Try
            Dim webStorageHelper = New Obnevio.WebAccess.Web.Util.WebStorageHelper()
            Dim cleanup = New UntrackedSessionCleanup(webStorageHelper)
            cleanup.BeginListeningForPingSessions()
        Catch ex As Exception
            Logger.WriteLogEntry("[UntrackedSessionCleanup] Error in BeginListeningForPingSessions", WLLogLevel.Normal)
            Logger.WriteLogEntry(ex, WLLogLevel.Normal)
        End Try
    End Sub

    ''' <summary>
    ''' One timer for the AppDomain. Holding it in a shared field keeps it from being garbage
    ''' collected and keeps it reachable for Change.
    ''' </summary>
    Private Shared ExpireSessionsTimer As System.Threading.Timer = Nothing
    ''' <summary>
    ''' Page names held out of compression; when DisableGzipOnEdocDownload is set,
    ''' ElectronicFile.aspx is added at start.
    ''' </summary>
    Private Shared GZIP_EXCEPTIONS As New List(Of String)(New String() {"TileData.aspx", "PageImageData.aspx", "ThumbnailImageData.aspx", "ThumbnailImageDefsData.aspx"})
    ''' <summary>
    ''' Names of the response cookies that Application_EndRequest marks secure and HTTP-only;
    ''' matching is exact and case-sensitive.
    ''' </summary>
    Private Shared WebLinkCookies As New List(Of String)(New String() {"SearchColumns", "BrowseColumns", "lastSessionAccess", "MachineTag", "AcceptsCookies", LoginInterface.AspNetSessionCookieName})

    ''' <summary>
    ''' Attached to the federation module's AuthorizationFailed event by
    ''' Application_AuthenticateRequest.
    ''' </summary>
    Public Sub HandleAuthFailed(sender As Object, e As System.IdentityModel.Services.AuthorizationFailedEventArgs)
        ' On receiving an AuthorizationFailedEventArgs event that results from a POST request,
        ' redirect to login page. This allows web part page builder to modify the shared pages.
        If String.Equals(Me.Request.HttpMethod, "POST") Then
            Logger.WriteLogEntry("Authentication failed", WLLogLevel.Debug)
            Dim signInRequestUrl As String = String.Empty
            Try
                Dim wfAuthModule As WSFederationAuthenticationModule = DirectCast(sender, WSFederationAuthenticationModule)
                ' UrlReferrer is Nothing when the request has no Referer header. The exception
                ' that follows is logged and leaves the URL empty, which sends the request to
                ' Login.aspx.
                Dim referringAbsoluteUri = System.Web.HttpContext.Current.Request.UrlReferrer.AbsoluteUri
                ' A new GUID serves as the sign-in context and the referring page as the return
                ' address, so after signing in the user comes back to the page that posted.
                Dim signInRequest = wfAuthModule.CreateSignInRequest(Guid.NewGuid().ToString(), referringAbsoluteUri, wfAuthModule.PersistentCookiesOnPassiveRedirects)
                If signInRequest IsNot Nothing AndAlso signInRequest.RequestUrl IsNot Nothing Then
                    signInRequestUrl = signInRequest.RequestUrl
                End If
            Catch ex As Exception
                Logger.WriteLogEntry(ex, WLLogLevel.Debug)
            End Try

            If String.IsNullOrEmpty(signInRequestUrl) Then
                Logger.WriteLogEntry("Transferring to Login.aspx", WLLogLevel.Debug)
                ' Server.Transfer ends the current response, so the redirect below is only reached
                ' when a sign-in URL was built.
                Server.Transfer("Login.aspx")
            End If
            Logger.WriteLogEntry("Redirecting to " + signInRequestUrl, WLLogLevel.Debug)
            Response.Redirect(signInRequestUrl)
        End If
    End Sub

    Public Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        WebLinkCommon.Language.SetThreadCulture(Request)
        ' Stores the culture picked from the request as the session's language tag, for example
        ' en-US.
        Session("SessionLanguage") = System.Threading.Thread.CurrentThread.CurrentCulture.IetfLanguageTag
    End Sub

    Public Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        Dim context As HttpContext = HttpContext.Current
        Dim requestPath As String = context.Request.Path

        'only use GZIP when it is allowed
        If (AllowGZIP(requestPath)) Then

            Dim application As HttpApplication = CType(sender, HttpApplication)
            Dim AcceptEncoding As String = application.Request.Headers("Accept-Encoding")
            Dim Response As System.IO.Stream = application.Response.Filter

            If AcceptEncoding Is Nothing OrElse AcceptEncoding.Length = 0 Then
                'no need to enconding
            Else
                AcceptEncoding = AcceptEncoding.ToLower()

                If AcceptEncoding.Contains("gzip") Then
                    application.Response.Filter = New GZipStream(Response, CompressionMode.Compress)
                    application.Response.AppendHeader("Content-Encoding", "gzip")
                ElseIf AcceptEncoding.Contains("deflate") Then
                    application.Response.Filter = New DeflateStream(Response, CompressionMode.Compress)
                    application.Response.AppendHeader("Content-Encoding", "deflate")
                End If
            End If
        End If

        ' If needed, transfer the request to the unsupported browser page.
        If WebLinkCommon.UnsupportedBrowser.RedirectToBrowserUnsupportedPage(Request) Then
            Response.ContentType = "text/html"
            Server.Transfer("~/BrowserUnsupported.aspx", True)
        End If

        ' A request to an application rooted at /weblink8 is transferred to its redirect page, and
        ' that transfer ends the response before the https and URL handling below.
        If String.Equals(context.Request.ApplicationPath.ToLower().ToLower(), "/weblink8") Then
            context.Server.Transfer("/weblink8/Redirect/index.aspx", True)
        End If

        ' Redirect http request to https if necessary.
        ' For the cloud mode, by the time a request is being redirected here,
        ' The left-most pod has already redirected it to https.
        ' So we can safely just return for the cloud mode.
        Try
            Dim wlVirtualDirectory As WLVirtualDirectory = Nothing
            If WebLinkControls.WLConnectionManager.CloudMode = False AndAlso WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), wlVirtualDirectory) Then
                If Not wlVirtualDirectory Is Nothing AndAlso wlVirtualDirectory.UseSSL Then
                    ' Only plain http requests are redirected, so an https request is never sent
                    ' round again; the new URL keeps host, path and query and only switches the
                    ' scheme.
                    If String.Equals(context.Request.Url.Scheme, "http", StringComparison.OrdinalIgnoreCase) Then
                        Dim newUrl As String = (Request.Url.ToString().Replace("http:", "https:"))
                        context.Response.Redirect(newUrl)
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteLogEntry(ex, WLLogLevel.Normal)
        End Try

        ' The document, folder row and download URLs the pages emit name no file. A page's URL is sent on to the page
        ' (served at another path, a page would post back and resolve its relative links there); a download is served
        ' in place by its handler, so the browser keeps the file name. The values of the path go before the query.
        For Each virtualUrl As KeyValuePair(Of String, String) In VIRTUAL_PAGES.Concat(VIRTUAL_DOWNLOADS)
            ' Patterns are tried pages first, then downloads, against the app-relative path
            ' without its query, and the first match wins. For example ~/doc/12/Page3.aspx?x=1
            ' redirects to ~/DocView.aspx?id=12&page=3&x=1, while ~/doc/7/Attachment2-0.aspx is
            ' rewritten to ~/AnnotationAttachmentFile.aspx?docid=7&page=2&annIndex=0.
            Dim found As Match = Regex.Match(Request.AppRelativeCurrentExecutionFilePath, virtualUrl.Key, RegexOptions.IgnoreCase)
            If found.Success Then
                ' Url.Query includes its leading ?, so a length of 1 is an empty query. Otherwise
                ' the text after ? is appended with &, because each target already has a query.
                Dim target As String = found.Result(virtualUrl.Value) & If(Request.Url.Query.Length > 1, "&" & Request.Url.Query.Substring(1), "")
                If VIRTUAL_PAGES.ContainsKey(virtualUrl.Key) Then
                    Response.Redirect(target)
                Else
                    ' Passing False keeps the client's path as the base, so the browser still sees
                    ' the original URL; for ~/PDF/abc/report.pdf the handler gets f=abc while the
                    ' file name report.pdf stays in the address.
                    context.RewritePath(target, False)
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The URL forms of document pages and folder rows (app-relative patterns) and the page that shows each.
    ''' </summary>
    Private Shared ReadOnly VIRTUAL_PAGES As New Dictionary(Of String, String) From {
        {"^~/doc/(\d+)/Page(\d+)\.aspx$", "~/DocView.aspx?id=$1&page=$2"},
        {"^~/fol/(\d+)/Row(\d+)\.aspx$", "~/Browse.aspx?id=$1&row=$2"}}

    ''' <summary>
    ''' The URL forms of electronic files, annotation attachments and generated PDFs and the handler that serves each.
    ''' </summary>
    Private Shared ReadOnly VIRTUAL_DOWNLOADS As New Dictionary(Of String, String) From {
        {"^~/doc/(\d+)/Electronic\.aspx$", "~/ElectronicFile.aspx?docid=$1"},
        {"^~/doc/(\d+)/Attachment(\d+)-(\d+)\.aspx$", "~/AnnotationAttachmentFile.aspx?docid=$1&page=$2&annIndex=$3"},
        {"^~/PDF/([^/]+)/[^/]+\.pdf$", "~/DownloadPDF.aspx?f=$1"}}

    Public Sub Application_AuthenticateRequest(sender As Object, e As EventArgs)
        ' Runs on every request. Removing the handler before adding it keeps HandleAuthFailed
        ' attached once, instead of once more on each request.
        Dim wfAuthModule As WSFederationAuthenticationModule = System.IdentityModel.Services.FederatedAuthentication.WSFederationAuthenticationModule
        If Not IsNothing(wfAuthModule) Then
            RemoveHandler wfAuthModule.AuthorizationFailed, AddressOf HandleAuthFailed
            AddHandler wfAuthModule.AuthorizationFailed, AddressOf HandleAuthFailed
        End If
    End Sub

    Private Function AllowGZIP(path As String) As Boolean
        Return False
    End Function

    Public Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' The error is logged but not cleared, so ASP.NET's normal error handling still follows.
        Logger.WriteLogEntry(Server.GetLastError(), WLLogLevel.Normal)
    End Sub

    Public Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Session state is cleared first, and then the session's connection is closed.
            WLSession.SessionEnded(Session.SessionID)
        Catch ex As Exception
            Logger.WriteLogEntry(ex, WLLogLevel.Normal)
        End Try

        Try
            ' There is no request at session end, so the connection is looked up from the session
            ' alone and is left open when AnonymousAcsAuth is set. Failures are caught at both
            ' levels; the outer one is dropped silently.
            Dim conn As WLConnection = WLConnectionManager.GetConnectionHelper(Session, Nothing, True)
            Try
                If Not IsNothing(conn) AndAlso Not WebLinkControls.WLConnectionManager.AnonymousAcsAuth Then
                    conn.TerminateConnection()
                End If
            Catch ex As Exception
                Logger.WriteLogEntry(ex, WLLogLevel.Normal)
            End Try
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        WebLinkControls.WebLinkApplication.Shutdown()
    End Sub

    Public Sub Application_PreRequestHandlerExecute(ByVal sender As Object, ByVal e As EventArgs)
        ' Sets the culture again on the thread that runs the handler, since Session_Start only
        ' does so for a session's first request.
        WebLinkCommon.Language.SetThreadCulture(Request)
    End Sub

    Public Sub Application_PostRequestHandlerExecute(ByVal sender As Object, ByVal e As EventArgs)
        Dim pageApp As System.Web.HttpApplication = DirectCast(sender, System.Web.HttpApplication)
        CleanUp(pageApp.Context)
    End Sub

    Public Sub Application_EndRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Only cookies set on this response are changed; cookies the browser already holds keep
        ' their flags until they are sent again.
        For Each cookie As String In Response.Cookies.AllKeys
            If WebLinkCookies.Contains(cookie) Then
                WebLinkCommon.CookieUtil.SetSecure(Response.Cookies(cookie), Me.Request)
                WebLinkCommon.CookieUtil.SetHttpOnly(Response.Cookies(cookie))
            End If
        Next
    End Sub

    ''' <summary>
    ''' For a crawler request whose handler is not a login page, terminates the session's connection
    ''' and abandons the session, so crawlers do not keep sessions open. Runs after every handler
    ''' and from the federated logout module. The steps collected in sb go to an attached debugger,
    ''' and any exception is caught.
    ''' </summary>
    Friend Shared Sub CleanUp(ByVal context As HttpContext)
        Dim sb As String = "CleanUp "
        Try
            If context.Request.Browser.Crawler AndAlso Not context.Handler.GetType.Name.ToLowerInvariant.Contains("login") Then
                sb += "Request is crawler, "
                ' A handler that does not use session state leaves Session as Nothing, and in that
                ' case nothing is ended.
                If Not context.Session Is Nothing Then
                    Try
                        Dim conn As WLConnection = WLConnectionManager.GetConnectionHelper(context.Session, context.Request, True)
                        sb += "Conn is null? " & IsNothing(conn)
                        If Not IsNothing(conn) Then
                            sb += " terminating connection"
                            conn.TerminateConnection()
                        End If
                    Catch ex As Exception
                        sb += "Caught exception: " + ex.Message
                    End Try
                    ' Abandon runs even when terminating the connection failed.
                    context.Session.Abandon()
                End If
            Else
                sb += "Not terminating session for agent " + context.Request.UserAgent
            End If
        Catch ex As Exception
            sb += "Caught exception: " + ex.Message
        Finally
            Debugger.Log(1, "Cleanup", sb)
        End Try
    End Sub

    Private Shared expireSessionsRunning As Integer = 0
    Private Sub ExpireSessionsCallback(ByVal o As Object)
        ' Exchange sets the flag and returns its old value, so only a tick that finds 0 does the
        ' work; a tick that fires while an earlier one is still working returns at once.
        If Interlocked.Exchange(expireSessionsRunning, 1) = 0 Then
            ' Each step has its own handler, so a failure is logged at Trace level, the later
            ' steps still run, and the flag is reset at the end.
            Try
                WebStorageUtil.ExpireSessions()
            Catch ex As Exception
                Logger.WriteLogEntry(ex, WLLogLevel.Trace)
            End Try

            Try
                WebLinkControls.WLSessionInfo.FlushCachedSessions()
            Catch ex As Exception
                Logger.WriteLogEntry(ex, WLLogLevel.Trace)
            End Try

            Try
                Obnevio.WebAccess.WebStorage.WebStorageUtil.CleanupExpiredSessions()
            Catch ex As Exception
                Logger.WriteLogEntry(ex, WLLogLevel.Trace)
            End Try

            Interlocked.Exchange(expireSessionsRunning, 0)
        End If
    End Sub
End Class


Public Class WLFederatedLogoutModule
    Inherits FederatedLogoutModule

    Protected Overrides Sub DoCleanup(sessionID As String)
        ' The session ID is not used; cleanup works from the current request, so it only ends a
        ' session when that request comes from a crawler.
        [Global].CleanUp(HttpContext.Current)
    End Sub


End Class

#End Region 'Application Class
