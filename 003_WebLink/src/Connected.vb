' Serves as the base page for every page that needs a repository connection. Page_Init times the
' request, then works out the repository from the "repo" query value, or from "dbid" outside cloud
' mode. It then fetches the connection, builds the customization helper, and either transfers to
' the login page or refreshes a last-access cookie. GetNoConnectionTransferURL reads that cookie
' to tell an expired login from a failed connection. The shared GetLoginPath builds login URLs
' that carry a fixed set of query values. Derived pages must call CheckConnection in their
' Page_Load, and Page_Error sends session-timeout errors to the login page.
Imports System.Web
Imports System.Web.UI
Imports Obnevio.RepositoryAccess
Imports WebLinkControls
Imports WebLinkCommon
Imports System.Runtime.InteropServices
Imports System.Collections.Specialized
Imports System.Collections.Generic
Imports System.IO

Public Class Connected
    Inherits InternationalizedPage

    Protected m_Conn As WLConnection
    ''' <summary>
    ''' Filled once, under a lock, by GetLoginPath and then only read; it holds lower-case query
    ''' names that are copied onto login URLs.
    ''' </summary>
    Protected Shared loginInputs As StringCollection 'Keeps track of the various inputs to the login page that we want to keep
    Protected m_Stopwatch As Stopwatch
    Protected m_TimerName As String

    ' Used to determine whether to transfer to the Timeout page ('Login expired'), or to the No Connection page ('Unable to connect')
    Protected Shared ReadOnly m_SessionIDKey As String = "WebLinkSession"

    ''' <summary>
    ''' Name of the cookie whose value is the DateTime.Now tick count of the last request that had a
    ''' connection.
    ''' </summary>
    Protected Shared ReadOnly m_SessionAccessTimeKey As String = "lastSessionAccess"

    'Properties to expose MVC-like params to the view
    Public Class PageParams
        Public Property isCloud As Boolean
    End Class

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
        AddHandler Page.Error, AddressOf Page_Error

        Using New WebLinkControls.Performance.CallTimer("Page_Init")
            ' Timer name comes from the file part of the URL, e.g. "/app/Browse.aspx" gives
            ' "Page-Browse.aspx".
            m_TimerName = String.Format("Page-{0}", Path.GetFileName(Request.Url.AbsolutePath))
            m_Stopwatch = New Stopwatch()
            m_Stopwatch.Start()

            Dim vdir As String = WLConnectionManager.VDirNameFromRequest(Request)
            Dim strRepo As String = GetRepoFromQuery()
            ' Maps dbid to a repository name only outside cloud mode and only when no repo was
            ' given.
            If Not WLConnectionManager.CloudMode AndAlso String.IsNullOrEmpty(strRepo) Then
                Dim dbid As String = GetSafeDbidFromQuery()
                strRepo = WLConnectionManager.RepoNameFromDbid(vdir, dbid)
            End If

            Using New Performance.CallTimer("ConnectedPageGetConnection")
                Try
                    ' The flag is True when no repository name was resolved. Any failure is
                    ' swallowed and leaves m_Conn Nothing, which triggers the transfer below.
                    m_Conn = WLConnectionManager.GetConnectionHelper(Me.Session, Me.Request, If(String.IsNullOrEmpty(strRepo), True, False))
                Catch ex As Exception
                End Try
            End Using

            ' Built only when not already set; a preview key selects the overload that takes it.
            If m_customizationHelper Is Nothing Then
                Dim previewKey As String = GetPreviewKey()
                If String.IsNullOrEmpty(previewKey) Then
                    m_customizationHelper = New WLConfigUtility.CustomizationHelper(WLConnectionManager.GetAccountId(strRepo), WLConfigUtility.WLConfigHelper.UseWebStorage, vdir)
                Else
                    m_customizationHelper = New WLConfigUtility.CustomizationHelper(WLConnectionManager.GetAccountId(strRepo), previewKey, WLConfigUtility.WLConfigHelper.UseWebStorage, vdir)
                End If
            End If

            If IsNothing(m_Conn) Then
                ' The helper is built first so the no-connection page still has customization.
                ' Exit Sub keeps the access cookie from being refreshed for a failed connection.
                Server.Transfer(GetNoConnectionTransferURL(), True)
                Exit Sub
            End If

            UpdateSessionAccessCookie()
        End Using
    End Sub

    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles MyBase.Unload
        ' Assumes Page_Init created the stopwatch.
        m_Stopwatch.Stop()
    End Sub

    Private Function GetRepoFromQuery() As String
        Dim strRepo As String = Request.QueryString("repo")
        If String.IsNullOrEmpty(strRepo) Then
            strRepo = ""
        Else
            ' Keeps only the text before the first comma, e.g. "Sales,Archive" becomes "Sales".
            Dim i = strRepo.IndexOf(",")
            If i >= 0 Then
                strRepo = strRepo.Substring(0, i)
            End If
        End If
        Return strRepo
    End Function

    Private Function GetSafeDbidFromQuery() As String
        Dim strDBID As String = Request.QueryString("dbid")
        If String.IsNullOrEmpty(strDBID) Then
            strDBID = ""
        Else
            ' The raw dbid is never returned; only what GetValidDbid produces.
            strDBID = Util.StringExtensions.GetValidDbid(strDBID)
        End If
        Return strDBID
    End Function

    ''' <summary>
    ''' Allows us to get at the dbid or repo parameter in a web safe way.
    ''' </summary>
    Protected Function GetSafeDbOrRepoParam() As String
        Try
            Dim repo As String = GetRepoFromQuery()
            ' Query values take priority; the open connection supplies name and dbid only when the
            ' query lacks them.
            If String.IsNullOrEmpty(repo) AndAlso Not IsNothing(m_Conn) Then
                repo = m_Conn.Name
            End If

            If WLConnectionManager.CloudMode Then
                Return "repo=" + Uri.EscapeDataString(repo)
            End If

            Dim dbid As String = Me.GetSafeDbidFromQuery()
            If String.IsNullOrEmpty(dbid) AndAlso Not IsNothing(m_Conn) Then
                dbid = m_Conn.DBID
            End If

            ' Outside cloud mode the result is e.g. "repo=My%20Repo&dbid=3", or just "dbid=3" with
            ' no repository name. Any exception yields an empty string.
            Return (If(String.IsNullOrEmpty(repo), "", "repo=" + Uri.EscapeDataString(repo) + "&")) + "dbid=" + dbid

        Catch ex As Exception
            Return ""
        End Try
    End Function

    Protected Function GetSafePreviewParam() As String
        Dim preview As String = Request.QueryString("preview")
        If Not String.IsNullOrEmpty(preview) Then
            ' Drops every non-alphanumeric character, e.g. "ab-1" becomes "preview=ab1".
            preview = New String(preview.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
            Return "preview=" + preview
        Else
            Return ""
        End If
    End Function

    Protected Function GetHomePageUrl() As String
        Dim url As String
        Dim safeDbOrRepoParam As String = GetSafeDbOrRepoParam()
        Dim safePreviewParam As String = GetSafePreviewParam()
        Dim params As String = safeDbOrRepoParam + If(Not String.IsNullOrEmpty(safePreviewParam), "&" & safePreviewParam, "")
        Try
            Dim virtualDir As WLConfigUtility.WLVirtualDirectory = Nothing
            ' Throws when m_Conn is Nothing; the Catch then still returns the welcome URL.
            WLConfigUtility.WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_Conn.Name)) _
                .TryGetWLVirtualDirectory(WLConfigUtility.WLConfigHelper.GetVirtualDirectoryName(), virtualDir)

            If (Not virtualDir Is Nothing) AndAlso virtualDir.ShowHomeLink Then
                url = Page.ResolveUrl("~/Welcome.aspx?") + params
            Else
                ' With no virtual-directory entry or ShowHomeLink off, the link does nothing.
                url = "javascript:void(0);"
            End If
        Catch ex As Exception
            url = Page.ResolveUrl("~/Welcome.aspx?") + params
        End Try

        Return url

    End Function

    Private Sub UpdateSessionAccessCookie()
        Dim accessCookie As HttpCookie = Request.Cookies(m_SessionAccessTimeKey)
        If IsNothing(accessCookie) Then
            ' A new cookie is marked HttpOnly; it has no expiry, so it lives for the browser
            ' session.
            accessCookie = New HttpCookie(m_SessionAccessTimeKey, DateTime.Now.Ticks) With {
                .HttpOnly = True
                }
            Response.Cookies.Add(accessCookie)
        Else
            accessCookie.Value = DateTime.Now.Ticks
            Response.Cookies.Add(accessCookie)
        End If

    End Sub

    Private Function GetNoConnectionTransferURL() As String
        Dim strCon As String = GetLoginPath(Request, Server)

        ' Only a new session can be an expired one. Both cookies must exist and be non-empty, or
        ' the plain login path is returned.
        If Session.IsNewSession Then
            If Not IsNothing(Request.Cookies(m_SessionIDKey)) AndAlso Not IsNothing(Request.Cookies(m_SessionAccessTimeKey)) Then
                Dim sessionCookie As HttpCookie = Request.Cookies(m_SessionIDKey)
                Dim accessCookie As HttpCookie = Request.Cookies(m_SessionAccessTimeKey)
                If Not String.IsNullOrEmpty(sessionCookie.Value) AndAlso Not String.IsNullOrEmpty(accessCookie.Value) Then
                    Dim lastAccess As Long = CLng(accessCookie.Value)
                    Dim timeAccess As DateTime = New DateTime(lastAccess)
                    Dim timeLimit As DateTime = timeAccess.AddHours(2)
                    ' Example: last access 10:00, now 11:30, limit 12:00, so "&isTimeout=1" is
                    ' added. At 12:30 no flag is added.
                    If timeLimit > DateTime.Now Then
                        ' Affects only this request's cookie collection; the browser's copy is
                        ' untouched.
                        Request.Cookies.Remove(m_SessionAccessTimeKey)
                        strCon += "&isTimeout=1"
                    End If
                End If
            End If
        End If

        Return strCon

    End Function

    Public Shared Function IsVirtualPath(ByRef Path As String) As Boolean
        Dim uppercasePath = Path.ToUpper
        ' Case-insensitive, e.g. "/app/doc/12" matches.
        Return (uppercasePath.Contains("/DOC/") OrElse uppercasePath.Contains("/FOL/"))
    End Function

    Public Shared Function GetLoginPath(ByRef Request As System.Web.HttpRequest, ByRef Server As System.Web.HttpServerUtility) As String
        ' The lock keeps concurrent first requests from building the shared list twice.
        SyncLock GetType(Connected)
            If IsNothing(loginInputs) Then
                loginInputs = New Specialized.StringCollection()

                loginInputs.Add("dbid")
                loginInputs.Add("repo")
                loginInputs.Add("showlogin")
                loginInputs.Add("searchname")
                loginInputs.Add("searchcommand")
                loginInputs.Add("id")
                loginInputs.Add("startid")
                loginInputs.Add("preview")
            End If
        End SyncLock

        Dim returnUrl As String = String.Empty
        ' Virtual paths keep no query string in dest.
        If IsVirtualPath(Request.Path) Then
            returnUrl = Uri.EscapeDataString(Request.Path)
        Else
            ' Get all the query params to send to the login page
            Dim queryParams As New Dictionary(Of String, String)
            ' Keyless entries (a bare "?flag") are skipped. For a repeated key, QueryString
            ' returns the values comma-joined, stored once.
            For Each strKey As String In Request.QueryString.Keys
                If Not String.IsNullOrEmpty(strKey) Then
                    queryParams(strKey) = Request.QueryString(strKey)
                End If
            Next

            If queryParams.Count > 0 Then
                Dim serverUtility As System.Web.HttpServerUtility = Server
                ' Values are URL-encoded, then the whole path and query is escaped again so it
                ' fits in one dest value.
                returnUrl = Uri.EscapeDataString(Request.Path + "?" + String.Join("&", queryParams.Select(Function(p) p.Key + "=" + serverUtility.UrlEncode(p.Value)).ToArray()))
            Else
                returnUrl = Uri.EscapeDataString(Request.Path)
            End If
        End If

        Dim strCon = "~/Login.aspx?dest=" + returnUrl

        If Not Request.Url.Query.Length > 0 Then
            Return strCon
        End If

        ' Matching names are copied raw from the query, case-insensitively. Example:
        ' "/Browse.aspx?DBID=1&foo=2" gives
        ' "~/Login.aspx?dest=%2FBrowse.aspx%3FDBID%3D1%26foo%3D2&DBID=1".
        For Each strInput As String In Request.Url.Query.Substring(1).Split("&")
            Dim inputName As String = strInput.Split("=")(0).ToLower()
            If loginInputs.Contains(inputName) Then
                strCon += "&" + strInput

            End If
        Next

        Return strCon

    End Function

    Protected Sub SetCookie(CookieName As String, Key As String, Value As String)
        GlobalUserSettings.SetCookie(Request, Response, CookieName, Key, Value)
    End Sub

    Protected Sub RedirectToLogin()
        'Redirects to the login with the dest parameter being the current page
        Dim ds = Request.Path
        Dim strCon As String = String.Empty

        ' Len is non-zero only for a present, non-empty value; id wins over startid.
        If Len(Request.QueryString("id")) Then

            strCon = "?id=" + Uri.EscapeDataString(Request.QueryString("id")) + "&"
        ElseIf Len(Request.QueryString("startid")) Then
            strCon = "?startid=" + Uri.EscapeDataString(Request.QueryString("startid")) + "&"
        Else
            strCon = "?"
        End If

        If Len(Request.QueryString("searchname")) Then
            strCon += "searchname=" + Uri.EscapeDataString(Request.QueryString("searchname"))
            strCon += "&"
        End If

        If Len(Request.QueryString("searchcommand")) Then
            strCon += "searchcommand=" + Uri.EscapeDataString(Request.QueryString("searchcommand"))
            strCon += "&"
        End If

        If Len(Request.QueryString("openpdf")) Then
            strCon += "openpdf=" + Uri.EscapeDataString(Request.QueryString("openpdf"))
            strCon += "&"
        End If

        ' Every earlier part ends with "&", so the repo/dbid text completes the query; when it is
        ' empty a trailing "&" or "?" remains.
        strCon += GetSafeDbOrRepoParam()

        ' Transfers server-side rather than redirecting, so the browser URL stays the same.
        ' Example dest: "/Browse.aspx?id=5&dbid=1", escaped.
        Server.Transfer("Login.aspx?dest=" + Uri.EscapeDataString(ds + strCon))

    End Sub

    ''' <summary>
    ''' Checks whether the current connection is valid. If it is not, redirects to the login page.
    ''' 
    ''' THIS MUST BE CALLED IN THE INHERITING CLASS'S PAGE_LOAD FUNCTION!
    ''' </summary>
    Public Sub CheckConnection()
        Try
            ' The non-short-circuit And always asks IsLoggedIn, even when IsConnected is False.
            If Not (m_Conn.IsConnected And WLConnectionManager.IsLoggedIn(m_Conn.Session)) Then
                RedirectToLogin()
            End If
        Catch lEx As ObnevioRepositoryException
            ' Only a disconnection causes a redirect; other repository errors are absorbed here.
            If LFError.IsDisconnected(lEx) Then
                RedirectToLogin()
            End If
        End Try

    End Sub

    Private Sub Page_Error(sender As Object, e As EventArgs)
        ' Check for expired session.
        Dim ex As Exception = Server.GetLastError()
        Dim lex As ObnevioRepositoryException = TryCast(ex, ObnevioRepositoryException)
        ' Session timeouts and data-protection errors both end in a fresh login.
        If Not (lex Is Nothing) AndAlso ((lex.ErrorCode = WebLinkCommon.ErrorCodes.SessionTimeout) Or (lex.ErrorCode = WebLinkCommon.ErrorCodes.DataProtectionAPIError)) Then
            Server.ClearError()
            RedirectToLogin()
        Else
            ' Otherwise the Exception will be handled by the base class.
            ' Let other exception types fall through to the WebLinkCommon.WLErrorModule.
            Throw ex
        End If
    End Sub

    Protected Sub SetUpAboutLinkScript(aboutLink As System.Web.UI.HtmlControls.HtmlAnchor)
        aboutLink.ID = "AboutLink"
        Dim windowHeight As Int32 = 300
        Dim windowWidth As Int32 = 500
        Try
            ' Logo size is read from disk once per session and cached there.
            If String.IsNullOrEmpty(Session("aboutHeight")) OrElse String.IsNullOrEmpty(Session("aboutWidth")) Then
                Dim mainLogo = System.Drawing.Image.FromFile(m_customizationHelper.GetMainLogoSrc())
                Session("aboutHeight") = mainLogo.Height
                Session("aboutWidth") = mainLogo.Width
                mainLogo.Dispose()
            End If

            ' The window grows with the logo, e.g. a 200x600 logo gives height 500 and width 635.
            ' Any failure keeps 300x500.
            windowHeight = 300 + Session("aboutHeight")
            windowWidth = Math.Max(500, Session("aboutWidth") + 35)
        Catch ex As Exception

        End Try
        ' The script is wrapped with the page nonce so a content security policy allows it.
        Dim aboutScript As String = ContentSecurityPolicy.SurroundScriptWithSecureTags($"document.addEventListener('DOMContentLoaded', function () {{ 
                    var el = document.getElementById('AboutLink');
                    el.addEventListener('click', function(evt) {{ 
                        window.open(el.href,'WLAbout','height={windowHeight},width={windowWidth}');
                        evt.preventDefault();
                    }})
                }});", PageNonce)
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "AboutLinkScript", aboutScript)
    End Sub

    Public Overrides Function GetStyleSheetDeclaration() As String
        Dim stylesheet As String = ThemeHelper.GetStyleSheet(GetPreviewKey(), m_customizationHelper)
        ' A custom stylesheet, when found, takes the place of or extends the theme one.
        stylesheet = TryGetCustomStyleSheet(stylesheet, m_customizationHelper)
        Return stylesheet
    End Function

End Class
