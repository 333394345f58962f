Imports Xunit

''' <summary>
''' The controls of the pages with a visitor signed in to the sample repository behind the licence check.
''' </summary>
<Collection(HostedSite.Collection)>
Public Class SignedInTests

    <Fact>
    Public Sub BrowseShowsTheRootFoldersEntries()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim page As SiteResponse = visitor.Visit("Browse.aspx?id=1")
        Assert.Equal(200, page.Status)
        Assert.Contains("Invoices", page.Body)
        Assert.Contains("Correspondence", page.Body)
    End Sub
End Class
