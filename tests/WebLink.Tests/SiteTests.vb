Imports System.Threading
Imports Xunit

''' <summary>
''' The WebLink site as a visitor meets it, started the way the start command starts it: the sign-in page behind the
''' cookie check, the licence check that stays in force, the pages that answer without a sign-in, the transfer to the
''' sign-in page, the URL forms joined to their pages and handlers, and Application_Start's background work.
''' </summary>
<Collection(HostedSite.Collection)>
Public Class SiteTests

    ''' <summary>
    ''' Built from HostedSite.InstallPath so the expected text follows wherever the host installs
    ''' the site; both sign-in tests and the log test look for it in the response body.
    ''' </summary>
    Private Shared ReadOnly LicenceMessage As String = "The license in " & HostedSite.InstallPath & " is missing or not valid (error 1001)."

    ''' <summary>
    ''' A browser that passed the cookie check, on the sign-in form.
    ''' </summary>
    Private Shared Function OpenSignInForm(visitor As Visitor) As SiteResponse
        Return visitor.Visit("Login.aspx")
    End Function

    ''' <summary>
    ''' Posts the form back the way a WebForms page expects: the view state and event validation
    ''' copied from the rendered form, an empty event target and argument, the value of the first
    ''' option marked selected in the repository list, and the user, password and button.
    ''' </summary>
    Private Shared Function SignIn(visitor As Visitor, form As SiteResponse, user As String, password As String) As SiteResponse
        Dim fields As New Dictionary(Of String, String) From {
            {"__VIEWSTATE", form.FieldValue("id=""__VIEWSTATE"" value=""([^""]*)""")},
            {"__EVENTVALIDATION", form.FieldValue("id=""__EVENTVALIDATION"" value=""([^""]*)""")},
            {"__EVENTTARGET", ""}, {"__EVENTARGUMENT", ""},
            {"TheLoginInterface$RepositoryDD", form.FieldValue("<option selected=""selected"" value=""([^""]*)""")},
            {"TheLoginInterface$UserBox", user}, {"TheLoginInterface$PasswordBox", password}, {"LoginButton", "Log in"}}
        ' The action is read from the HTML, where '&' is written as "&amp;"; without decoding it,
        ' the query would carry names such as "amp;dest" instead of separate parameters.
        Return visitor.Visit(form.FieldValue("<form method=""post"" action=""([^""]*)""").Replace("&amp;", "&"), fields)
    End Function

    ''' <summary>The destination the sign-in form carries for after the sign-in.</summary>
    Private Shared Function Destination(page As SiteResponse) As String
        Dim action As String = page.FieldValue("<form method=""post"" action=""([^""]*)""")
        ' Everything after the first '?' is parsed as the query, and a missing '?' gives IndexOf
        ' -1, so the whole action is parsed; for example,
        ' "Login.aspx?dest=%2FWebLink%2FAbout.aspx" yields "/WebLink/About.aspx" once decoded.
        Dim query = System.Web.HttpUtility.ParseQueryString(action.Substring(action.IndexOf("?"c) + 1))
        ' The collection returns Nothing when the action has no dest parameter.
        Return query("dest")
    End Function

    <Fact>
    Public Sub LoginShowsTheSignInFormOnceTheBrowserPassedTheCookieCheck()
        Dim visitor As New Visitor(Visitor.Browser)
        Dim form As SiteResponse = OpenSignInForm(visitor)

        ' The cr=1 marker is what CookieCheck.aspx appends when it sends a browser on, as the next
        ' test shows.
        Assert.Equal("Login.aspx?cr=1", visitor.Url)
        Assert.Equal(200, form.Status)
        Assert.Contains("name=""TheLoginInterface$UserBox""", form.Body)
        Assert.Contains("name=""TheLoginInterface$PasswordBox""", form.Body)
        ' SignIn posts whatever value this selected option carries, so this line fixes the
        ' repository value that the sign-in tests send.
        Assert.Contains("<option selected=""selected"" value=""Sample###Sample###L###false###0"">Sample</option>", form.Body)
        Assert.Contains("name=""LoginButton""", form.Body)
    End Sub

    <Fact>
    Public Sub SigningInEndsInTheInvalidLicenceMessageWithTheSampleUserAndWithAnEmptyUserName()
        Dim visitor As New Visitor(Visitor.Browser)

        ' Both sign-ins share one visitor, and each fetches a fresh form so that every post
        ' carries its own view state and validation values.
        Dim signedIn As SiteResponse = SignIn(visitor, OpenSignInForm(visitor), "admin", "admin")
        Dim emptyName As SiteResponse = SignIn(visitor, OpenSignInForm(visitor), "", "")

        For Each response In {signedIn, emptyName}
            Assert.Equal(200, response.Status)
            Assert.StartsWith("Login.aspx", visitor.Url)
            Assert.Contains(LicenceMessage, response.Body)
        Next
    End Sub

    <Fact>
    Public Sub CookieCheckErrorAboutAndCalendarAnswer()
        Dim visitor As New Visitor(Visitor.Browser)

        ' The host is called directly rather than through the visitor, so the 302 answer itself
        ' can be examined; the redirect parameter is the encoded form of /WebLink/Welcome.aspx.
        Dim cookieCheck As SiteResponse = HostedSite.Host.Process("CookieCheck.aspx", "redirect=%2FWebLink%2FWelcome.aspx", Nothing, "", Visitor.Browser)
        Assert.Equal(302, cookieCheck.Status)
        Assert.EndsWith("/WebLink/Welcome.aspx?cr=1", cookieCheck.Header("Location"))
        ' Each header is cut after its first ';', so "Set-Cookie: AcceptsCookies=1; path=/"
        ' becomes "Set-Cookie: AcceptsCookies=1;", and a header with no ';' becomes empty, because
        ' IndexOf returns -1 and Substring(0, 0) is used.
        Assert.Contains("Set-Cookie: AcceptsCookies=1;", cookieCheck.Headers.Select(Function(h) h.Substring(0, h.IndexOf(";"c) + 1)))

        Dim errorPage As SiteResponse = visitor.Visit("Error.aspx")
        Assert.Equal(200, errorPage.Status)
        Assert.Contains("<h1 id=""ErrorMsg"" class=""ErrorMsg"">An error occurred while processing your request.</h1>", errorPage.Body)

        Dim about As SiteResponse = visitor.Visit("About.aspx")
        Assert.Equal(200, about.Status)
        ' About answers without a sign-in, yet its form still names About itself as the
        ' destination.
        Assert.Equal("/WebLink/About.aspx", Destination(about))

        ' The date is read month first: 03/05/2031 must preselect March and 2031.
        Dim calendar As SiteResponse = visitor.Visit("calendar8.aspx?date=03/05/2031&tgtID=due")
        Assert.Equal(200, calendar.Status)
        Assert.Contains("<option selected=""selected"" value=""March"">", calendar.Body)
        Assert.Contains("<option selected=""selected"" value=""2031"">", calendar.Body)
    End Sub

    <Fact>
    Public Sub AnOldInternetExplorerIsShownTheUnsupportedBrowserPage()
        Dim page As SiteResponse = New Visitor("Mozilla/4.0 (compatible; MSIE 8.0; Windows NT 6.1)").Visit("Login.aspx")
        Assert.Equal(200, page.Status)
        Assert.Contains("<h1>Browser not supported</h1>", page.Body)
    End Sub

    <Fact>
    Public Sub BrowseWithoutASignInSendsTheVisitorToLoginWithBrowseAsTheDestination()
        Dim visitor As New Visitor(Visitor.Browser)

        Dim page As SiteResponse = visitor.Visit("Browse.aspx?id=3")

        ' The destination is the original path and query, URL-encoded: /WebLink/Browse.aspx?id=3
        ' becomes %2FWebLink%2FBrowse.aspx%3Fid%3D3.
        Assert.StartsWith("Login.aspx?dest=%2FWebLink%2FBrowse.aspx%3Fid%3D3", visitor.Url)
        Assert.Contains("name=""TheLoginInterface$UserBox""", page.Body)
        Assert.Equal("/WebLink/Browse.aspx?id=3", Destination(page))
    End Sub

    <Fact>
    Public Sub DocumentFolderAndPdfUrlsAreServedByThePageOrHandlerTheyStandFor()
        Dim visitor As New Visitor(Visitor.Crawler)

        ' A page's URL is sent on to the page; without a sign-in the page transfers to Login.
        Assert.Equal("/WebLink/DocView.aspx?id=10&page=2&preview=x", Destination(visitor.Visit("doc/10/Page2.aspx?preview=x")))
        ' The visitor's URL is the page the short form stands for, not Login, and the extra query
        ' part preview=x is kept after id and page.
        Assert.Equal("DocView.aspx?id=10&page=2&preview=x", visitor.Url)
        Assert.Equal("/WebLink/Browse.aspx?id=3&row=20", Destination(visitor.Visit("fol/3/Row20.aspx")))
        Assert.Equal("Browse.aspx?id=3&row=20", visitor.Url)
        ' A download's URL is served in place by its handler.
        Assert.Equal("/WebLink/ElectronicFile.aspx?docid=10", Destination(visitor.Visit("doc/10/Electronic.aspx")))
        ' With no sign-in the attachment handler reports the missing connection of the document it was given.
        Assert.Equal("vdirName cannot be empty", visitor.Visit("doc/10/Attachment1-2.aspx").Body)
        ' A new GUID is used on each run, so any value in that path segment must still be answered
        ' with 200.
        Dim pdf As SiteResponse = visitor.Visit("PDF/" & Guid.NewGuid().ToString() & "/Report.pdf")
        Assert.Equal(200, pdf.Status)
        ' Names under doc/{id}/ other than the recognised ones are not joined to any page or
        ' handler.
        Assert.Equal(404, visitor.Visit("doc/10/Other.aspx").Status)
    End Sub

    <Fact>
    Public Sub ApplicationStartsBackgroundWorkRunsWithoutAnErrorInTheLog()
        Dim visitor As New Visitor(Visitor.Crawler)
        Dim form As SiteResponse = visitor.Visit("Login.aspx")
        ' Only log text written after this point is searched for the timer and session lines; the
        ' MonitorSessions entry line is checked against the whole log because Application_Start
        ' writes it before this test runs.
        Dim logStart As Integer = HostedSite.LogText.Length

        ' A crawler's session ends with its request: Session_End logs out what the refused sign-in left behind.
        Assert.Contains(LicenceMessage, SignIn(visitor, form, "admin", "admin").Body)
        Dim log As String = ""
        ' Polls up to 50 times at 100 ms each, about five seconds in all, and stops early once
        ' both lines have appeared; the assertions then run on whatever text was gathered.
        For wait As Integer = 1 To 50
            log = HostedSite.LogText.Substring(logStart)
            If log.Contains("MonitorSessions - timer triggered") AndAlso log.Contains("Session ended") Then Exit For
            Thread.Sleep(100)
        Next

        Assert.Contains("Entering MonitorSessions", HostedSite.LogText)
        Assert.Contains("MonitorSessions - timer triggered", log)
        Assert.Contains("Session ended", log)
        ' The log is split on LF, and a line counts as an error when it has "] " plus an [Error]
        ' or [Critical] tag; lines containing "licen" are let through because the refused sign-in
        ' is expected to log the licence failure.
        Dim errors = log.Split({vbLf}, StringSplitOptions.None).Where(Function(line) line.Contains("] ") AndAlso (line.Contains(" [Error] ") OrElse line.Contains(" [Critical] ")) AndAlso Not line.Contains("licen")).ToList()
        Assert.Empty(errors)
    End Sub
End Class
