Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit

''' <summary>
''' The client side of the pages, with a visitor signed in to the sample repository behind the licence check: the
''' scripts a page includes answer and define the client classes and functions its inline scripts construct and call,
''' and the PDF dialog's transition page follows an export job.
''' </summary>
<Collection(HostedSite.Collection)>
Public Class ClientScriptTests

    <Theory>
    <InlineData("DocView.aspx?id=13")>
    <InlineData("Browse.aspx?id=1")>
    <InlineData("Search.aspx")>
    Public Sub IncludedScriptsDefineWhatThePageConstructsAndCalls(url As String)
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim page As SiteResponse = visitor.Visit(url)
        Assert.Equal(200, page.Status)

        ' The page's own scripts and every script it includes (web resources of WebLinkControls, files of the site).
        Dim scripts As String = page.Body
        For Each include As Match In Regex.Matches(page.Body, "<script[^>]* src=""/WebLink/([^""]+)""")
            Dim script As String = WebUtility.HtmlDecode(include.Groups(1).Value)
            Dim served As SiteResponse = visitor.Visit(script)
            Assert.Equal(200, served.Status)
            ' A file of the site goes out through SendResponseFromFile, which the test's request does not write: the file
            ' it served is read in its place.
            scripts &= If(served.Bytes.Length > 0, served.Body, File.ReadAllText(Path.Combine(HostedSite.Root, "WebLink", script)))
        Next

        Dim used As New List(Of String)
        For Each constructed As Match In Regex.Matches(page.Body, "new ([A-Z]\w*)\(")
            used.Add("function " & constructed.Groups(1).Value & "(")
        Next
        For Each called As Match In Regex.Matches(page.Body, "\$\.(publish|subscribe)\(|(OnExecuteSearch)\(\)")
            used.Add(If(called.Groups(1).Success, "$." & called.Groups(1).Value & " = function", "function OnExecuteSearch("))
        Next
        Assert.Contains("function MediaDisplay(", used)
        For Each definition As String In used.Distinct()
            Assert.Contains(definition, scripts)
        Next
    End Sub

    <Fact>
    Public Sub PdfTransitionFollowsTheExportJobOfItsKey()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim key As String = Regex.Match(visitor.Visit("GeneratePDF.aspx?Key=13&PageRange=1%20-%203&Watermark=").Body, "<key>([0-9a-f-]{36})</key>").Groups(1).Value
        Assert.NotEmpty(key)

        ' The page reloads itself while the job runs; the job ends in the licence stand-in's refusal, which it shows.
        Dim transition As SiteResponse = visitor.Visit("PDFTransition.aspx?Key=" & key)
        For attempt As Integer = 1 To 120
            If Not transition.Body.Contains("window.location.reload()") Then
                Exit For
            End If
            Thread.Sleep(500)
            transition = visitor.Visit("PDFTransition.aspx?Key=" & key)
        Next
        Assert.Contains("alert(""The licence of WebLink could not be read", transition.Body)
    End Sub
End Class
