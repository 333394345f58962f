' Serves the login page: it signs out and clears the session when asked, prepares the login
' control from the virtual directory's login entries, and sends the user to the requested page
' after login. Page_PreInit runs first and, on a first non-cloud visit, sends the browser to
' CookieCheck.aspx unless "cr=1" is in the URL or LFDS is enabled; with "cr=1" but no cookies it
' disconnects and shows an error. Page_Load then fills the control by DBID, may redirect to the
' LFDS login page, and with showlogin turns auto-login into a disabled form that shows
' DUMMY_PASSWORD. The button handler puts stored credentials back before calling Login, and the
' LoggedIn handler rebuilds the destination from ViewState("RequestedURL") and redirects or
' transfers there.
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Web

Imports Obnevio.WebAccess.WebStorage

Imports WebLinkCommon
Imports WebLinkControls
Imports WLConfigUtility

Public Class Login
    Inherits InternationalizedPage
    ''' <summary>
    ''' Empty, so a missing or empty dest leaves ViewState("RequestedURL") empty, and the LoggedIn
    ''' handler then falls back to Request.ApplicationPath.
    ''' </summary>
    Const DefaultURL As String = ""
    ''' <summary>
    ''' Set to True only by the button handler, and it lasts for this request only; the LoggedIn
    ''' handler reads it to choose Response.Redirect over Server.Transfer.
    ''' </summary>
    Private manualLogin As Boolean = False
    ''' <summary>
    ''' Built by RemoveQueryString and read by KeepKey, so KeepKey can only run after
    ''' RemoveQueryString has set it.
    ''' </summary>
    Private keyRegex As Regex
    ''' <summary>
    ''' Placeholder put into the password box when showlogin disables an auto-login form; the button
    ''' handler sees it together with Disabled and swaps in the stored credentials.
    ''' </summary>
    Private Shared ReadOnly DUMMY_PASSWORD As String = "********"   '' Dummy value for password.
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The order matters: sign-out runs first, then the entry setup, then the showlogin changes,
    ''' which must come after the setup because they override AutoLogin; the base Page_Load runs
    ''' last so it sees the finished control state.
    ''' </summary>
    Protected Overrides Sub Page_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Using New WebLinkControls.Performance.CallTimer()

            CheckTimeoutQueryString()
            ' True whenever the showlogin parameter comes with a value, even an empty one.
            Dim isDB As Boolean = Not IsNothing(Request.QueryString("showlogin"))
            ' Crawlers skip both the sign-out and Session.Clear.
            If ((isDB = True) And (Request.Browser.Crawler() = False)) Then
                If (Me.Page.IsPostBack = False) Then
                    Try
                        Dim connection As WLConnection = Nothing
                        Try
                            ' A failure here is logged and leaves connection as Nothing, so
                            ' control falls to the federation branch.
                            connection = WLConnectionManager.GetConnectionHelper(Me.Session, Me.Request, True)
                        Catch x As Exception
                            Logger.WriteLogEntry(x, WLLogLevel.EXCEPTION)
                        End Try

                        If (Not IsNothing(connection)) Then
                            ' Logout returns the URI to sign out at; when it is empty the page
                            ' just goes on and shows the login form.
                            Dim logoutRedirectionUri As String = WLConnectionManager.GetConnectionManager(Session).Logout(connection.VdirName, connection.Name, Context)
                            If (Not String.IsNullOrEmpty(logoutRedirectionUri)) Then
                                Logger.WriteLogEntry("Signed out; redirecting to " + logoutRedirectionUri, WLLogLevel.INFO)
                                Try
                                    ' Response.Redirect ends the request by raising
                                    ' ThreadAbortException; catching it apart keeps a normal
                                    ' redirect out of the warning log.
                                    Response.Redirect(logoutRedirectionUri)
                                Catch ex As System.Threading.ThreadAbortException
                                    'do nothing
                                Catch ex As Exception
                                    Logger.WriteLogEntry(ex, WLLogLevel.WARNING)
                                End Try
                            End If
                        ElseIf Not IsNothing(System.IdentityModel.Services.FederatedAuthentication.WSFederationAuthenticationModule) Then
                            ' No WebLink connection but a WS-Federation module is present: signing
                            ' out with an empty vdir and name ends the federated session alone.
                            Dim logoutRedirectionUri As String = WLConnectionManager.GetConnectionManager(Session).Logout("", "", Context)
                            If (Not String.IsNullOrEmpty(logoutRedirectionUri)) Then
                                Logger.WriteLogEntry("Signed out; redirecting to " + logoutRedirectionUri, WLLogLevel.INFO)
                                Response.Redirect(logoutRedirectionUri)
                            End If
                        End If
                    Catch ex As System.Threading.ThreadAbortException
                        'do nothing
                    Catch ex As Exception
                        Logger.WriteLogEntry(ex, WLLogLevel.EXCEPTION)
                    End Try
                End If

                ' Runs on postbacks as well, so each request that carries showlogin starts from an
                ' empty session.
                Session.Clear()

            End If
            AppDomain.CurrentDomain.SetData("SQLServerCompactEditionUnderWebHosting", True)

            If (Page.IsPostBack) Then
                ' In change-password mode the login button is hidden, since the control's own
                ' change-password form takes over.
                If (Me.TheLoginInterface.AllowChangePassword = True) Then
                    Me.LoginButton.Visible = False
                Else
                    Me.LoginButton.Visible = True
                End If
            End If

            Dim requestedURL As String = Request.QueryString("dest")
            If IsNothing(requestedURL) Then
                requestedURL = DefaultURL
            ElseIf (requestedURL.Length = 0) Then
                requestedURL = DefaultURL
            End If
            ' Kept in ViewState so it survives the postback that raises LoggedIn.
            ViewState("RequestedURL") = requestedURL
            LoginButton.Value = m_strings.GetString("STR_LOG_IN")
            Try
                ' For anonymous ACS login the repository comes from the repo parameter inside the
                ' unescaped dest. Example: dest "%2Fbrowse.aspx%3Frepo%3DR" becomes
                ' "/browse.aspx?repo=R", so DatabaseName is "R". A missing dest throws, the outer
                ' catch logs a warning, and the entry setup below never runs.
                If (WLConnectionManager.AnonymousAcsAuth()) Then
                    Dim destRedir = Page.Request.QueryString("dest")
                    If Not IsNothing(destRedir) Then
                        Dim credirUri As String = Uri.UnescapeDataString(destRedir)
                        Dim queryIndex = credirUri.IndexOf("?")
                        If queryIndex >= 0 Then
                            Dim qString = HttpUtility.ParseQueryString(credirUri.Substring(queryIndex))
                            Dim repoFromCredir = qString.Get("repo")
                            If Not IsNothing(repoFromCredir) Then
                                Me.TheLoginInterface.DatabaseName = repoFromCredir
                            End If
                        End If
                    Else
                        Throw New Exception("Need repo parameter for anonymous login")
                    End If
                Else
                    Dim accountId As String = WLConnectionManager.GetAccountId()
                    ' Refreshed before the lookup so the latest virtual directory settings are
                    ' used.
                    WLConfigHelper.GetConfiguration(accountId).Refresh()
                    Dim myVD As WLVirtualDirectory = Nothing
                    ' When the virtual directory is not found, the whole setup below is skipped
                    ' and the control keeps its defaults.
                    If WLConfigHelper.GetConfiguration(accountId).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName, myVD) Then

                        'Get DBID
                        Dim intDBID As Integer = CType(TheLoginInterface.GetDBID(), Integer)
                        Dim entry As LoginEntry = myVD.GetLoginEntryByDBID(intDBID)
                        'Accounts for the addendum where if a user accesses "Login.aspx" URL with an invalid DBID, 
                        'the DBID is defaulted to the default DBID. However, the textbox still shows the invalid DBID
                        If IsNothing(entry) AndAlso myVD.EnableDefaultDBID = True Then
                            ' Example: the URL gives DBID 99, no entry has it, EnableDefaultDBID
                            ' is on and DefaultDBID is 1; the entry for 1 is used and intDBID
                            ' becomes 1, while the textbox still shows 99.
                            entry = myVD.GetLoginEntryByDBID(myVD.DefaultDBID)
                            If (Not IsNothing(entry)) Then
                                intDBID = myVD.DefaultDBID
                            End If
                        End If

                        'If switching repos in dropdownbox and the DBID is the defaultDBID, then pass the defaultDBID into the dropdown box
                        If Not IsPostBack _
                           AndAlso myVD.EnableDefaultDBID = True Then
                            If intDBID = myVD.DefaultDBID Then
                                ' Only on first load, and only when the resolved DBID is the
                                ' default, so the dropdown opens on the default entry.
                                TheLoginInterface.DBID = myVD.DefaultDBID
                            End If
                        End If

                        If Not isDB _
                           AndAlso myVD.LFDSEnabled _
                           AndAlso
                           Not IsNothing(entry) AndAlso entry.UseLFDS AndAlso
                           Not String.IsNullOrEmpty(myVD.ServerURL) Then
                            TheLoginInterface.AutoLogin = True

                            ' A malformed ServerURL throws here, and the outer catch logs it as a
                            ' warning.
                            Dim serverUrl As Uri = New Uri(myVD.ServerURL)
                            Dim lfdsPath As String = serverUrl.GetLeftPart(UriPartial.Path).TrimEnd("/"c) + "/LFDS/LoginLFDS.aspx"
                            Dim queryUrl As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(serverUrl.Query)

                            If String.IsNullOrEmpty(queryUrl.Get("dest")) Then
                                queryUrl.Set("dest", Uri.EscapeDataString(requestedURL))
                            End If

                            If String.IsNullOrEmpty(queryUrl.Get("repo")) Then
                                queryUrl.Set("repo", entry.Database)
                            End If

                            If String.IsNullOrEmpty(queryUrl.Get("dbid")) Then
                                queryUrl.Set("dbid", CStr(entry.DBID))
                            End If

                            Response.Redirect(lfdsPath + "?" + queryUrl.ToString(), True)
                        End If

                        If Not IsNothing(entry) Then
                            If Not Page.IsPostBack And Not WLConnectionManager.CloudMode And Not entry.AutoLogin Then
                                Try
                                    ' Sends an empty HttpOnly session cookie, made secure by
                                    ' CookieUtil for this request, but only if this session has no
                                    ' logged-in repository. Any error is ignored, so the form
                                    ' still loads.
                                    If String.IsNullOrEmpty(WLConnectionManager.LoggedInRepoFromSessionId(Session.SessionID)) Then 'only remove cookie if they haven't logged in yet
                                        Dim removeCookie As New HttpCookie(WebLinkControls.LoginInterface.AspNetSessionCookieName, "")
                                        removeCookie.HttpOnly = True
                                        WebLinkCommon.CookieUtil.SetSecure(removeCookie, Request)
                                        Response.SetCookie(removeCookie)
                                    End If
                                Catch ex As Exception
                                End Try
                            End If

                            TheLoginInterface.DatabaseName = entry.Database
                            TheLoginInterface.DisplayName = entry.DisplayName
                            TheLoginInterface.ShowLatestVersionOnly = entry.ShowLatestVersionOnly

                            ' A matched entry fixes the repository and server, so the user can't
                            ' edit those boxes.
                            TheLoginInterface.RepositoryBoxDisabled = True
                            TheLoginInterface.ServerBoxDisabled = True

                            TheLoginInterface.UseWindowsAuthentication = entry.UseWindowsAuthentication
                            TheLoginInterface.UseSSL = entry.UseSSL

                            If myVD.LoginEntries.Count = 1 Then
                                ' With one entry the friendly-name dropdown is hidden; otherwise
                                ' it keeps the control's default.
                                TheLoginInterface.ShowFriendlyNameDropDown = False
                            End If

                            ' Windows authentication with AutoLogin uses the entry's user name if
                            ' set and its decrypted password if stored, else an empty one. Windows
                            ' authentication without AutoLogin leaves a manual login. Otherwise
                            ' auto-login happens exactly when the entry has a user name.
                            If entry.UseWindowsAuthentication Then
                                If Not String.IsNullOrEmpty(entry.Username) Then
                                    TheLoginInterface.UserName = entry.Username
                                End If

                                If (entry.AutoLogin) Then
                                    TheLoginInterface.Password = ""
                                    If Not String.IsNullOrEmpty(entry.Password) Then
                                        TheLoginInterface.Password = WLConfigUtility.IConfigurationData.Decrypt(entry.Password)
                                    End If
                                    TheLoginInterface.AutoLogin = True
                                    ' as of 9.2, with kerb turned on in IIS, use windows authentication
                                Else
                                    'autoLogin = False And UseWindowsAuthentication = True
                                    TheLoginInterface.UseWindowsAuthentication = True
                                    TheLoginInterface.AutoLogin = False
                                End If
                            Else
                                If String.IsNullOrEmpty(entry.Username) Then
                                    TheLoginInterface.AutoLogin = False
                                Else
                                    TheLoginInterface.UserName = entry.Username
                                    TheLoginInterface.Password = WLConfigUtility.IConfigurationData.Decrypt(entry.Password)
                                    TheLoginInterface.AutoLogin = True
                                End If
                            End If
                        Else
                            ' No entry matched: the boxes become editable, there is no auto-login,
                            ' and the button is disabled only when the virtual directory has no
                            ' entries at all.
                            TheLoginInterface.RepositoryBoxDisabled = False
                            TheLoginInterface.ServerBoxDisabled = False
                            TheLoginInterface.AutoLogin = False
                            If myVD.LoginEntries.Count = 0 Then
                                LoginButton.Disabled = True
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                Logger.WriteLogEntry(ex, WLLogLevel.WARNING)
            End Try
            TheLoginInterface.PreventReconnect = False
            ' With showlogin, an entry that would auto-login shows a disabled, filled-in form
            ' instead; DUMMY_PASSWORD fills an empty password so the box isn't blank. AutoLogin is
            ' always turned off here, so the user must press the button.
            If (isDB) Then
                If (TheLoginInterface.AutoLogin) Then
                    If (String.IsNullOrEmpty(TheLoginInterface.Password)) Then
                        TheLoginInterface.Password = DUMMY_PASSWORD
                    End If
                    TheLoginInterface.Disabled = True
                End If
                TheLoginInterface.AutoLogin = False
            End If
            Try
                ' Created only if nothing earlier set it; a non-empty preview key picks the
                ' overload that takes it. A failure is logged and the helper stays Nothing.
                If m_customizationHelper Is Nothing Then
                    Dim vdName As String = WLConnectionManager.VDirNameFromRequest(Request)
                    Dim previewKey As String = Me.GetPreviewKey()
                    If (String.IsNullOrEmpty(previewKey)) Then
                        m_customizationHelper = New CustomizationHelper(String.Empty, WLConfigHelper.UseWebStorage, vdName)
                    Else
                        m_customizationHelper = New CustomizationHelper(String.Empty, previewKey, WLConfigHelper.UseWebStorage, vdName)
                    End If
                End If
            Catch ex As Exception
                Logger.WriteLogEntry(ex, WLLogLevel.WARNING)
            End Try

            MyBase.Page_Load(sender, e)

        End Using
    End Sub

    ''' <summary>
    ''' Uses CSS display, not Visible, so the button stays in the page markup even when HideLogin
    ''' hides it.
    ''' </summary>
    Private Sub Page_PreRender(sender As System.Object, e As System.EventArgs) Handles MyBase.PreRenderComplete
        If (TheLoginInterface.HideLogin = True) Then
            Me.LoginButton.Style.Add("display", "none")
        Else
            Me.LoginButton.Style.Add("display", "")
        End If
    End Sub

    ''' <summary>
    ''' Any non-empty isTimeout value shows the timeout message; Page_Load calls this first, before
    ''' anything can clear the error text.
    ''' </summary>
    Private Sub CheckTimeoutQueryString()
        Dim timeoutVal = Request.QueryString("isTimeout")
        If (Not String.IsNullOrEmpty(timeoutVal)) Then
            TheLoginInterface.SetErrorText(m_strings.GetString("STR_SESSION_TIMEOUT_MSG"))
        End If
    End Sub


#Region "Events"

    Protected Sub LoginButton_ServerClick(sender As Object, e As EventArgs) Handles LoginButton.ServerClick
        Try
            Dim passwordNullOrEmpty = String.IsNullOrEmpty(TheLoginInterface.Password)
            Dim isPasswordDummy = TheLoginInterface.Password.Equals(DUMMY_PASSWORD) AndAlso TheLoginInterface.Disabled
            ' A password the user typed skips this block and is used as it is; only an empty
            ' password, or the placeholder on a disabled form, leads to the lookup of stored
            ' credentials.
            If passwordNullOrEmpty OrElse isPasswordDummy Then
                Dim dbidString As String = CStr(TheLoginInterface.GetDBID())

                Dim intDBID As Integer
                ' A DBID that doesn't parse becomes -1 before the lookup.
                If (Not Integer.TryParse(dbidString, intDBID)) Then
                    dbidString = CStr(-1)
                End If

                Dim myVD As WLVirtualDirectory = Nothing
                WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).TryGetWLVirtualDirectory(WLConfigUtility.WLConfigHelper.GetVirtualDirectoryName(), myVD)
                Dim TheLoginEntry As LoginEntry = myVD.GetLoginEntryByDBID(CInt(dbidString))
                Dim matchFound As Boolean = Not IsNothing(TheLoginEntry)

                ' Even if the login failed, set login entry to default login entry for auto login
                If isPasswordDummy AndAlso myVD.EnableDefaultDBID AndAlso Not matchFound Then
                    TheLoginEntry = myVD.GetLoginEntryByDBID(myVD.DefaultDBID)
                    matchFound = True
                    ' Set DBID to the Default DBID
                    dbidString = CStr(myVD.DefaultDBID)
                End If

                ' A Windows auto-login entry logs in with an empty password and the entry's user
                ' name, if it has one.
                If matchFound AndAlso TheLoginEntry.UseWindowsAuthentication AndAlso TheLoginEntry.AutoLogin Then
                    TheLoginInterface.UseWindowsAuthentication = True
                    If Not String.IsNullOrEmpty(TheLoginEntry.Username) Then
                        TheLoginInterface.UserName = TheLoginEntry.Username
                    End If
                    TheLoginInterface.Password = String.Empty
                    TheLoginInterface.AutoLogin = True
                ElseIf matchFound AndAlso TheLoginInterface.UserName.Length > 0 Then
                    ' The stored password is used only when the typed user name matches the
                    ' entry's, ignoring case, so "admin" matches "ADMIN". ShowLatestVersionOnly is
                    ' copied whenever a name was typed, whether or not it matched.
                    If Not String.IsNullOrEmpty(TheLoginEntry.Username) AndAlso TheLoginInterface.UserName.ToUpper() = TheLoginEntry.Username.ToUpper() Then
                        TheLoginInterface.Password = WLConfigUtility.IConfigurationData.Decrypt(TheLoginEntry.Password)
                        TheLoginInterface.AutoLogin = True
                    End If
                    TheLoginInterface.ShowLatestVersionOnly = TheLoginEntry.ShowLatestVersionOnly
                End If
            End If

            ' Set before Login, so if LoggedIn is raised during this call it uses
            ' Response.Redirect.
            manualLogin = True
            TheLoginInterface.Login()
        Catch ex As System.Threading.ThreadAbortException
            'do nothing
        Catch ex As Exception
            Logger.WriteLogEntry(ex, WLLogLevel.EXCEPTION)
        End Try
    End Sub

    Private Function KeepKey(ByVal k As String) As Boolean
        If IsNothing(k) Then Return False
        ' Keys with no name, from query parts without "=", are dropped. Any other key is dropped
        ' when it contains one of the removal names anywhere in it, ignoring case.
        Return Not keyRegex.IsMatch(k)
    End Function

    Private Function RemoveQueryString(ByVal path As String, ParamArray ByVal keys() As String) As String
        If IsNothing(keys) Or keys.Length = 0 Then
            Return path
        End If

        'sharepoint guys may return without /, in which case uri instantiation will fail
        If (path.Substring(0, 1) <> "/") Then
            path = "/" & path
        End If

        ' The path is made absolute only so Uri can split it. The result keeps only AbsolutePath
        ' and the filtered query, never the host. For example,
        ' "/WebLink/browse.aspx?dbid=1&repo=R&fol=5" with keys dbid and repo gives
        ' "/WebLink/browse.aspx?fol=5". Leading slashes are cut to one, as a browser reads "//" as
        ' the start of another host.
        Dim url As New Uri(String.Format("{0}://{1}{2}", Request.Url.Scheme, Request.Url.Authority, path))
        Dim ar As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(url.Query)
        ' The keys are joined as regex alternatives, e.g. "(dbid)|(cr)|(repo)", and are used as
        ' patterns without escaping.
        keyRegex = New Regex("(" & String.Join(")|(", keys) & ")", RegexOptions.IgnoreCase)

        ' Kept keys stay in order and each value is escaped again; a repeated key yields its
        ' values joined by commas, so "a=1&a=2" becomes "a=1%2C2".
        Dim qs = String.Join("&", ar.AllKeys.Where(Function(k) KeepKey(k)).Select(Function(k) k & "=" & Uri.EscapeDataString(ar(k))).ToArray())
        If String.IsNullOrEmpty(qs) Then
            Return "/" & url.AbsolutePath.TrimStart("/"c)
        Else
            Return "/" & url.AbsolutePath.TrimStart("/"c) + "?" + qs
        End If
    End Function

    Private Sub TheLoginInterface_LoggedIn(sender As Object, e As LoggedInEventArgs) Handles TheLoginInterface.LoggedIn
        Dim requestedURL As String = ""
        ' With no stored destination the user goes to the application root. Otherwise dbid, cr and
        ' repo are stripped, e.g. "/WebLink/browse.aspx?dbid=1&cr=1&fol=5" becomes
        ' "/WebLink/browse.aspx?fol=5", and they are added back below from the live connection.
        If String.IsNullOrEmpty(ViewState("RequestedURL")) Then
            requestedURL = Request.ApplicationPath
        Else
            requestedURL = RemoveQueryString(ViewState("RequestedURL").ToString(), "dbid", "cr", "repo")
        End If

        'on initial hit (requestedURL is application root by default), correct DBID if user uses old style URL (DB)
        'for now on, need both DBID and REPO because LoggedInReposOrDefault in connectionmanager requires the repo (name) if using a URL
        '   it will only work with a name if the repo is the short name, which is only the name if the repo doesn't define a displayname in the virtual directory config
        If (Not Connected.IsVirtualPath(requestedURL)) Then
            ' DBID no longer present in cloud mode but repo is still unique
            If (Not WLConnectionManager.CloudMode) Then
                ' The "?" or "&" depends on whether a query is already there:
                ' "/WebLink/browse.aspx?fol=5" with DBID 2 becomes ".../browse.aspx?fol=5&dbid=2".
                ' In cloud mode no dbid is added.
                If requestedURL.IndexOf("dbid=") = -1 Then
                    If requestedURL.IndexOf("?") = -1 Then
                        requestedURL &= "?dbid=" & e.Connection.DBID
                    Else
                        requestedURL &= "&dbid=" & e.Connection.DBID
                    End If
                End If
            End If

            If requestedURL.IndexOf("repo=") = -1 AndAlso (Not IsNothing(Request.UrlReferrer)) Then
                Dim referrer = Request.UrlReferrer.AbsoluteUri.ToLower()
                ' Checked on the lowercased referrer. The repo is escaped, but ref and preview are
                ' copied from the referrer's parsed query as decoded values.
                If referrer.Contains("&ref") And referrer.Contains("&preview") Then
                    'this captures the case where a download link to an email is clicked W/O a current WA session
                    Dim refBuilder As UriBuilder = New UriBuilder(Request.UrlReferrer.AbsoluteUri)
                    Dim parsedRefQuery As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(refBuilder.Query)
                    requestedURL = String.Format("{0}{1}repo={2}&ref={3}&preview={4}", requestedURL, If(requestedURL.IndexOf("?") = -1, "?", "&"), Uri.EscapeDataString(e.Connection.Name), parsedRefQuery.Get("ref"), parsedRefQuery.Get("preview"))
                ElseIf requestedURL.IndexOf("?") = -1 Then
                    requestedURL &= "?repo=" & Uri.EscapeDataString(e.Connection.Name)
                Else
                    requestedURL &= "&repo=" & Uri.EscapeDataString(e.Connection.Name)
                End If
            End If
        End If

        ' Saved before leaving, since both the redirect and the transfer below end this page's
        ' work.
        CType(Context.Items("PersistableCollection"), PersistableCollection).Save()

        ' Download targets go through Download.aspx, with the full destination escaped into dest.
        If IsDownloadLink(requestedURL) Then
            Dim downloadUri = "Download.aspx?dest=" + Uri.EscapeDataString(requestedURL)
            Response.Redirect(downloadUri, False)
        Else
            ' A button login or no stored destination uses a client redirect, so the browser's
            ' address changes. Otherwise, on an auto-login from the first visit, Server.Transfer
            ' keeps the form. Transfer errors are passed on only when web storage is used.
            If ((manualLogin) Or String.IsNullOrEmpty(ViewState("RequestedURL"))) Then
                Response.Redirect(requestedURL, False)
            Else
                If WLConfigHelper.UseWebStorage Then
                    Server.Transfer(requestedURL, True)
                Else
                    Try
                        Server.Transfer(requestedURL, True)
                    Catch
                        'when in debug mode, we sometimes get a null reference error at ApplicationInstance.CompleteRequest()
                    End Try
                End If
            End If
        End If
    End Sub

    Private Function IsDownloadLink(ByVal url As String) As Boolean
        Dim downloadLinks As String() = {"/PDFExporter\.aspx", "/PDF/(.+)/(.+)\.pdf", "/PDF10/(.+?)/(.+)", "/Electronic\.aspx", "/ElectronicFile\.aspx", "/(.*)/doc/(.+)/Attachment(.+)-(.+)\.aspx", "/AnnotationAttachmentFile\.aspx"}

        ' Each pattern gets the application path, without its trailing slash, in front, and the
        ' match is unanchored and ignores case. Example: with "/WebLink",
        ' "/WebLink/Electronic.aspx?id=3" counts as a download. The application path goes into the
        ' regex without escaping.
        Dim linkPattern As String = "(" & String.Join(")|(", downloadLinks.Select(Function(s) Request.ApplicationPath.TrimEnd("/"c) & s).ToArray()) & ")"

        Return System.Text.RegularExpressions.Regex.IsMatch(url, linkPattern, RegexOptions.IgnoreCase)
    End Function

    Private Function GetBrowserString() As String
        Dim b As System.Web.HttpBrowserCapabilities = Me.Context.Request.Browser
        ' The minor version is cut to two characters and ".0" is dropped. Example: Firefox, major
        ' 3, minor ".6" gives "Firefox 3.6", and major 10 with ".0" gives "Firefox 10".
        Dim revision As String = b.MinorVersionString
        If Not String.IsNullOrEmpty(revision) AndAlso revision.Length >= 2 Then
            revision = revision.Substring(0, 2)
        End If
        If revision = ".0" Then
            revision = String.Empty
        End If
        Dim browserName = b.Browser.Trim()
        If Me.Context.Request.UserAgent.Contains("BlackBerry") Then
            browserName = "BlackBerry " & browserName
        End If

        ' For Opera 9.8 everything after "Version/" in the user agent is used, e.g.
        ' "Version/10.10" gives "Opera 10.10"; without that marker the normal format is used.
        If b.Browser.Trim() = "Opera" And b.MajorVersion = 9 And revision = ".8" Then
            Dim idx As Integer = Me.Context.Request.UserAgent.IndexOf("Version/")
            If idx > 0 Then
                Dim version As String = Me.Context.Request.UserAgent.Substring(idx + 8)
                Return String.Format("{0} {1}", browserName, version)
            Else
                Return String.Format("{0} {1}{2}", browserName, b.MajorVersion, revision)
            End If
        Else
            Return String.Format("{0} {1}{2}", browserName, b.MajorVersion, revision)
        End If


    End Function

    Protected ReadOnly Property RegisteredCompany As String
        Get
            ' Read once and cached in ViewState, so postbacks reuse the first value instead of
            ' reading the license again.
            If IsNothing(ViewState("RegisteredCompany")) Then
                ViewState("RegisteredCompany") = WebLinkCommon.License.LicenseInfo.RegisteredCompany
            End If
            Return CStr(ViewState("RegisteredCompany"))
        End Get
    End Property

    Protected ReadOnly Property GetRegisteredCompany As String
        Get
            ' Reads the license every time, and any exception gives the fixed "UNREGISTERED
            ' VERSION" text.
            Try
                Return WebLinkCommon.License.LicenseInfo.RegisteredCompany
            Catch ex As Exception
                Return "UNREGISTERED VERSION"
            End Try
        End Get
    End Property
    Protected Sub Page_PreInit(sender As System.Object, e As System.EventArgs) Handles MyBase.PreInit
        Dim rawUrl = Request.RawUrl
        ' Only on first, non-crawler visits outside cloud mode; postbacks skip all cookie
        ' handling.
        If ((Me.Page.IsPostBack = False) And Request.Browser.Crawler() = False And Not WLConnectionManager.CloudMode) Then
            ' A plain substring check on the raw URL, so "cr=1" anywhere, even inside another
            ' parameter, counts.
            If Not rawUrl.Contains("cr=1") Then
                'we don't want to force cookies check if this is an autologin request

                Dim myVD As WLVirtualDirectory = Nothing
                If WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName, myVD) _
                    AndAlso myVD.LFDSEnabled Then

                    'can skip the cookie check because LFDS_TICKET_COOKIE will be set now
                Else
                    ' The current path and query are escaped into redirect so CookieCheck.aspx can
                    ' send the browser back here.
                    Response.Redirect("~/CookieCheck.aspx?redirect=" + Uri.EscapeDataString(Request.Url.PathAndQuery))
                End If


            ElseIf (Not Request.Browser.Cookies OrElse Request.Cookies("AcceptsCookies") Is Nothing) Then
                Try
                    'first disconnect from the current persistent connection (which is from the failed autologin attempt)
                    Dim connection As WLConnection = WLConnectionManager.GetConnectionHelper(Me.Session, Me.Request, True)
                    If (Not IsNothing(connection)) Then
                        WLConnectionManager.GetConnectionManager(Session).Disconnect(connection.VdirName, connection.Name, PersistentBase.SafeSessionId(Me.Session.SessionID))
                    End If
                Catch ex As Exception
                End Try

                Dim ErrMessage As String = m_strings.GetString("INDEX_COOKIE_WARNING")
                ' Remote users get Error.aspx with the message stored on the session's connection
                ' manager; local requests throw it instead.
                If (Not Request.IsLocal) Then
                    WLSession.GetSessionObject(Me.Session).ConnectionManager.ErrorMsg = ErrMessage
                    Server.Transfer("Error.aspx", False)
                Else
                    Throw New Exception(ErrMessage)
                End If
            End If
        End If

    End Sub

#End Region
End Class
