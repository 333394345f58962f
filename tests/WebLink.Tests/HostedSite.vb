Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports Microsoft.Win32

''' <summary>
''' The built WebLink site hosted in this process, the way the start command serves it: a temporary copy of
''' 003_WebLink/src (markup, web.config, bin) under /WebLink, with an install folder beside it that holds the sample
''' configuration (logging every level) and that Mono's registry store (MONO_REGISTRY_PATH, read at the first registry
''' access) names as InstallPath. One copy serves every test.
''' </summary>
Public NotInheritable Class HostedSite
    Public Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "weblink-tests-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly InstallPath As String = Path.Combine(Root, "install") & Path.DirectorySeparatorChar
    Private Shared ReadOnly s_host As New Lazy(Of SiteHost)(AddressOf Start)

    Public Shared ReadOnly Property Host As SiteHost
        Get
            Return s_host.Value
        End Get
    End Property

    Public Shared ReadOnly Property LogText As String
        Get
            Dim file As String = Path.Combine(InstallPath, "Logs", "WebLink.log")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        End Get
    End Property

    ''' <summary>
    ''' Unloads the site after the tests that used it, as a host does when it stops: the session monitor thread that
    ''' Application_Start started would otherwise keep the test run from ending.
    ''' </summary>
    Public Const Collection As String = "Hosted WebLink site"

    Public Class Shutdown
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
            If s_host.IsValueCreated Then
                s_host.Value.Unload()
            End If
        End Sub
    End Class

    Private Shared Function Start() As SiteHost
        Dim checkout As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim site As String = Path.Combine(Root, "WebLink")
        CopyFolder(Path.Combine(checkout, "003_WebLink", "src"), site)
        For Each testPage As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestPages"))
            File.Copy(testPage, Path.Combine(site, Path.GetFileName(testPage)))
        Next
        Dim hostAssembly As String = GetType(SiteHost).Assembly.Location
        File.Copy(hostAssembly, Path.Combine(site, "bin", Path.GetFileName(hostAssembly)), True)

        Directory.CreateDirectory(InstallPath)
        Dim config As String = File.ReadAllText(Path.Combine(checkout, "lib", "WLConfigUtility", "sample", "WebLinkConfig.xml"))
        File.WriteAllText(Path.Combine(InstallPath, "WebLinkConfig.xml"), config.Replace("<Settings DefaultDBID=""0"" ", "<Settings DefaultDBID=""0"" LogLevel=""5"" "))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Obnevio\Obnevio WebLink")
            key.SetValue("InstallPath", InstallPath)
        End Using
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Remove()

        Dim host As SiteHost = CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/WebLink", site), SiteHost)
        host.ShortenSessionMonitorPause()
        Return host
    End Function

    Private Shared Sub CopyFolder(source As String, target As String)
        Directory.CreateDirectory(target)
        For Each file As String In Directory.GetFiles(source)
            IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)))
        Next
        For Each folder As String In Directory.GetDirectories(source)
            If Path.GetFileName(folder) <> "obj" Then
                CopyFolder(folder, Path.Combine(target, Path.GetFileName(folder)))
            End If
        Next
    End Sub

    Private Shared Sub Remove()
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>
''' Runs requests in the hosted site's application domain.
''' </summary>
Public Class SiteHost
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' The session monitor that Application_Start starts pauses 5 minutes before each pass; the tests want a pass
    ''' within a second.
    ''' </summary>
    Public Sub ShortenSessionMonitorPause()
        Type.GetType("WebLinkControls.SessionExpirationThread, WebLinkControls", True).GetField("MONITOR_INTERVAL_MS").SetValue(Nothing, 200)
    End Sub

    ''' <summary>
    ''' Ends the site as a host shuts it down (Application_End), so the threads Application_Start started end with it.
    ''' </summary>
    Public Sub Unload()
        HttpRuntime.UnloadAppDomain()
    End Sub

    ''' <summary>
    ''' Reads the configuration file of the install folder afresh, as the site's 5-minute refresh does.
    ''' </summary>
    Public Sub RefreshConfiguration()
        Type.GetType("WLConfigUtility.WLConfigHelper, WLConfigUtility", True).GetMethod("GetConfiguration").Invoke(Nothing, New Object() {""}).Refresh()
    End Sub

    Public Function Process(page As String, query As String, body As String, cookies As String, userAgent As String, Optional extraHeaders As String() = Nothing, Optional remoteAddress As String = Nothing) As SiteResponse
        Using output As New StringWriter()
            Dim request As New SiteRequest(page, query, output, body, cookies, userAgent) With {.ExtraHeaders = extraHeaders, .RemoteAddress = remoteAddress}
            HttpRuntime.ProcessRequest(request)
            request.Done.WaitOne(TimeSpan.FromMinutes(1))
            Return New SiteResponse With {.Status = request.Status, .Headers = request.Headers.ToArray(), .Body = output.ToString(), .Bytes = request.Bytes.ToArray()}
        End Using
    End Function
End Class

''' <summary>
''' A request with the user agent and cookies of a visitor, and a form body when it is a POST.
''' </summary>
Friend Class SiteRequest
    Inherits SimpleWorkerRequest

    Public ReadOnly Done As New ManualResetEvent(False)
    Public Status As Integer = 200
    Public ReadOnly Headers As New List(Of String)
    ''' <summary>The body as sent (the text writer keeps only what decodes as text).</summary>
    Public ReadOnly Bytes As New MemoryStream()
    Private ReadOnly m_page As String
    Private ReadOnly m_pathInfo As String = ""
    Private ReadOnly m_body As Byte()
    Private ReadOnly m_cookies As String
    Private ReadOnly m_userAgent As String
    ''' <summary>Further request headers ("Name: value") and the client's address (default: this machine).</summary>
    Public ExtraHeaders As String()
    Public RemoteAddress As String

    Public Sub New(page As String, query As String, output As TextWriter, body As String, cookies As String, userAgent As String)
        MyBase.New(page, query, output)
        m_page = page
        ' A JSON service method follows the handler's file name as path info (X.ashx/Method).
        Dim handlerEnd As Integer = page.IndexOf(".ashx/", StringComparison.OrdinalIgnoreCase)
        If handlerEnd >= 0 Then
            m_page = page.Substring(0, handlerEnd + 5)
            m_pathInfo = page.Substring(handlerEnd + 5)
        End If
        m_body = If(body Is Nothing, Nothing, Encoding.UTF8.GetBytes(body))
        m_cookies = cookies
        m_userAgent = userAgent
    End Sub

    ' The whole page path names the file (SimpleWorkerRequest takes what follows its first segment for path info).
    Public Overrides Function GetUriPath() As String
        Return GetAppPath() & "/" & m_page & m_pathInfo
    End Function

    Public Overrides Function GetFilePath() As String
        Return GetAppPath() & "/" & m_page
    End Function

    Public Overrides Function GetPathInfo() As String
        Return m_pathInfo
    End Function

    Public Overrides Function GetFilePathTranslated() As String
        Return Path.Combine(GetAppPathTranslated(), m_page.Replace("/"c, Path.DirectorySeparatorChar))
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return If(m_body Is Nothing, "GET", "POST")
    End Function

    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        Select Case index
            Case HeaderCookie
                Return m_cookies
            Case HeaderUserAgent
                Return m_userAgent
            Case HeaderContentType
                If m_body IsNot Nothing Then Return "application/x-www-form-urlencoded"
            Case HeaderContentLength
                If m_body IsNot Nothing Then Return m_body.Length.ToString()
        End Select
        Dim name As String = GetKnownRequestHeaderName(index) & ": "
        Dim extra As String = If(ExtraHeaders, New String() {}).FirstOrDefault(Function(h) h.StartsWith(name, StringComparison.OrdinalIgnoreCase))
        Return If(extra IsNot Nothing, extra.Substring(name.Length), MyBase.GetKnownRequestHeader(index))
    End Function

    Public Overrides Function GetRemoteAddress() As String
        Return If(RemoteAddress, MyBase.GetRemoteAddress())
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return m_body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
        Status = statusCode
    End Sub

    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        Headers.Add(GetKnownResponseHeaderName(index) & ": " & value)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        Headers.Add(name & ": " & value)
    End Sub

    Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
        Bytes.Write(data, 0, length)
        MyBase.SendResponseFromMemory(data, length)
    End Sub

    Public Overrides Sub EndOfRequest()
        MyBase.EndOfRequest()
        Done.Set()
    End Sub
End Class

<Serializable>
Public Class SiteResponse
    Public Status As Integer
    Public Headers As String()
    Public Body As String
    Public Bytes As Byte()

    Public Function Header(name As String) As String
        Return Headers.Where(Function(h) h.StartsWith(name & ": ", StringComparison.OrdinalIgnoreCase)).Select(Function(h) h.Substring(name.Length + 2)).FirstOrDefault()
    End Function

    ''' <summary>
    ''' The value of a hidden field or of the selected option of a form in the body.
    ''' </summary>
    Public Function FieldValue(pattern As String) As String
        Dim found = System.Text.RegularExpressions.Regex.Match(Body, pattern)
        Return If(found.Success, WebUtility.HtmlDecode(found.Groups(1).Value), Nothing)
    End Function
End Class

''' <summary>
''' A visitor of the hosted site: keeps the cookies the site sets and follows its redirects, as a browser does.
''' </summary>
Public Class Visitor
    Public Const Browser As String = "Mozilla/5.0 (X11; Linux x86_64; rv:120.0) Gecko/20100101 Firefox/120.0"
    Public Const Crawler As String = "curl/7.88.1"

    Private ReadOnly m_userAgent As String
    Private ReadOnly m_cookies As New Dictionary(Of String, String)
    ''' <summary>The app-relative URL of the last response.</summary>
    Public Url As String
    ''' <summary>Further headers sent with each request ("Name: value"), and the visitor's address when not this machine.</summary>
    Public RequestHeaders As New List(Of String)
    Public RemoteAddress As String

    Public Sub New(userAgent As String)
        m_userAgent = userAgent
    End Sub

    ''' <summary>
    ''' A browser signed in to the sample repository behind the licence check (TestPages/SignInBehindLicence.aspx).
    ''' </summary>
    Public Shared Function SignedIn(user As String, password As String) As Visitor
        Dim visitor As New Visitor(Browser)
        Dim answer As SiteResponse = visitor.Visit("SignInBehindLicence.aspx?user=" & user & "&password=" & password)
        If Not answer.Body.Contains("signed in") Then
            Throw New InvalidOperationException("sign-in behind the licence check failed: " & answer.Body)
        End If
        Return visitor
    End Function

    Private Sub KeepCookies(response As SiteResponse)
        For Each setCookie In response.Headers.Where(Function(h) h.StartsWith("Set-Cookie: "))
            Dim pair As String = setCookie.Substring(12).Split(";"c)(0)
            m_cookies(pair.Substring(0, pair.IndexOf("="c))) = pair.Substring(pair.IndexOf("="c) + 1)
            ' A cookie that expired is dropped, as a browser drops it.
            Dim expires = System.Text.RegularExpressions.Regex.Match(setCookie, "; expires=([^;]+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If expires.Success AndAlso DateTime.Parse(expires.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture) < DateTime.Now Then
                m_cookies.Remove(pair.Substring(0, pair.IndexOf("="c)))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Posts a JSON body to a JSON service method (X.ashx/Method) with the visitor's cookies.
    ''' </summary>
    Public Function PostJson(appUrl As String, json As String) As SiteResponse
        Dim cookieHeader As String = String.Join("; ", m_cookies.Select(Function(c) c.Key & "=" & c.Value))
        Dim response As SiteResponse = HostedSite.Host.Process(appUrl, "", json, cookieHeader, m_userAgent)
        KeepCookies(response)
        Return response
    End Function

    ''' <summary>
    ''' Requests an app-relative URL and follows the redirects within the site; the last response.
    ''' </summary>
    Public Function Visit(appUrl As String, Optional form As IDictionary(Of String, String) = Nothing) As SiteResponse
        Dim body As String = If(form Is Nothing, Nothing, String.Join("&", form.Select(Function(f) f.Key & "=" & Uri.EscapeDataString(f.Value))))
        For redirects As Integer = 0 To 5
            Url = appUrl
            Dim parts As String() = appUrl.Split(New Char() {"?"c}, 2)
            Dim cookieHeader As String = String.Join("; ", m_cookies.Select(Function(c) c.Key & "=" & c.Value))
            Dim response As SiteResponse = HostedSite.Host.Process(parts(0), If(parts.Length > 1, parts(1), ""), body, cookieHeader, m_userAgent, RequestHeaders.ToArray(), RemoteAddress)
            KeepCookies(response)
            Dim location As String = response.Header("Location")
            If response.Status <> 302 OrElse location Is Nothing Then
                Return response
            End If
            appUrl = location.Substring(location.IndexOf("/WebLink") + "/WebLink".Length).TrimStart("/"c)
            body = Nothing
        Next
        Throw New InvalidOperationException("too many redirects from " & appUrl)
    End Function
End Class

''' <summary>
''' The test classes of the hosted site share the one site, which is unloaded after the last of them.
''' </summary>
<Xunit.CollectionDefinition(HostedSite.Collection)>
Public Class HostedSiteCollection
    Implements Xunit.ICollectionFixture(Of HostedSite.Shutdown)
End Class

''' <summary>
''' What the test classes do with the hosted site's pages and configuration.
''' </summary>
Public Module SiteForms
    ''' <summary>
    ''' What the browser posts back from a page's form: its fields (ticked boxes only; a list's chosen or first option), the
    ''' event and the changes (Nothing drops a field).
    ''' </summary>
    Public Function PostBack(page As SiteResponse, eventTarget As String, Optional changes As Dictionary(Of String, String) = Nothing) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(page.Body, "<input([^>]*)>")
            Dim attributes As String = input.Groups(1).Value
            Dim name As Match = Regex.Match(attributes, " name=""([^""]+)""")
            Dim type As String = Regex.Match(attributes, " type=""([^""]+)""").Groups(1).Value
            If Not name.Success OrElse {"button", "submit", "image"}.Contains(type) OrElse ({"checkbox", "radio"}.Contains(type) AndAlso Not attributes.Contains("checked=")) Then Continue For
            Dim value As Match = Regex.Match(attributes, " value=""([^""]*)""")
            form(WebUtility.HtmlDecode(name.Groups(1).Value)) = If(value.Success, WebUtility.HtmlDecode(value.Groups(1).Value), If(type = "checkbox", "on", ""))
        Next
        For Each list As Match In Regex.Matches(page.Body, "<select name=""([^""]+)""[^>]*>([\s\S]*?)</select>")
            Dim chosen As Match = Regex.Match(list.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not chosen.Success Then chosen = Regex.Match(list.Groups(2).Value, "<option value=""([^""]*)""")
            If chosen.Success Then form(WebUtility.HtmlDecode(list.Groups(1).Value)) = WebUtility.HtmlDecode(chosen.Groups(1).Value)
        Next
        form("__EVENTTARGET") = eventTarget
        form("__EVENTARGUMENT") = ""
        For Each change In If(changes, New Dictionary(Of String, String))
            If change.Value Is Nothing Then form.Remove(change.Key) Else form(change.Key) = change.Value
        Next
        Return form
    End Function

    ''' <summary>
    ''' Runs an action with the virtual directory's settings changed in the install folder's configuration, then puts
    ''' the configuration back.
    ''' </summary>
    Public Sub WithConfiguration(change As Func(Of String, String), action As Action)
        HostedSite.Host.ToString()
        Dim file As String = Path.Combine(HostedSite.InstallPath, "WebLinkConfig.xml")
        Dim original As String = IO.File.ReadAllText(file)
        IO.File.WriteAllText(file, change(original))
        HostedSite.Host.RefreshConfiguration()
        Try
            action()
        Finally
            IO.File.WriteAllText(file, original)
            HostedSite.Host.RefreshConfiguration()
        End Try
    End Sub
End Module
