Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Viewing a document of the sample repository with a visitor signed in behind the licence check: the document page
''' (DocView9, DocViewM), its image, thumbnail, text, annotation and metadata handlers, the electronic file, the media
''' handler and DocumentService's methods.
''' </summary>
<Collection(HostedSite.Collection)>
Public Class DocumentViewTests

    ''' <summary>
    ''' A crawler's user-agent string, which the sign-in test uses to take the search-engine path
    ''' through the document page.
    ''' </summary>
    Private Const SearchEngine As String = "Googlebot/2.1 (+http://www.google.com/bot.html)"
    ''' <summary>
    ''' A phone browser's user-agent string. A visitor sending it is given the mobile form of the
    ''' document page.
    ''' </summary>
    Private Const Mobile As String = "Mozilla/5.0 (iPhone; CPU iPhone OS 17_0 like Mac OS X) AppleWebKit/605.1.15 (KHTML, like Gecko) Version/17.0 Mobile/15E148 Safari/604.1"
    ''' <summary>A visitor from another machine (documentation address), for whom the pages show their error page.</summary>
    Private Const ElsewhereAddress As String = "192.0.2.10"
    ''' <summary>
    ''' This is the sample repository's data folder, reached by climbing four levels from the test's
    ''' output directory. Served images and files are compared against the page images and files
    ''' stored there.
    ''' </summary>
    Private Shared ReadOnly Sample As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "Obnevio.RepositoryAccess", "RepositoryData", "Sample"))

    ''' <summary>
    ''' Takes the value the pattern's group captures from the page and HTML-decodes it, turning
    ''' &amp;amp; back into &amp;, so a captured src or action can be requested as a URL.
    ''' </summary>
    Private Shared Function Attribute(page As SiteResponse, pattern As String) As String
        Return WebUtility.HtmlDecode(page.FieldValue(pattern))
    End Function

    ''' <summary>True when the two images have the same size and the same dark and light pixels.</summary>
    Private Shared Function SamePixels(served As Byte(), storedFile As String) As Boolean
        ' The served bytes are decoded from a memory stream and the stored file is read from disk.
        ' Both bitmaps are disposed at End Using.
        Using a As New Bitmap(New MemoryStream(served)), b As New Bitmap(storedFile)
            ' A size difference ends the comparison before any pixel is read.
            If a.Width <> b.Width OrElse a.Height <> b.Height Then Return False
            For y As Integer = 0 To a.Height - 1
                For x As Integer = 0 To a.Width - 1
                    ' Pixels are compared only as dark or light, split at brightness 0.5.
                    ' Re-encoding and small colour shifts still compare equal, while different
                    ' content, such as another page's text, does not.
                    If (a.GetPixel(x, y).GetBrightness() > 0.5F) <> (b.GetPixel(x, y).GetBrightness() > 0.5F) Then Return False
                Next
            Next
        End Using
        ' Reaching this point means every pixel pair fell on the same side of the brightness
        ' threshold.
        Return True
    End Function

    ''' <summary>
    ''' Builds a postback the way a browser would. The page's view state and event validation are
    ''' copied into the fields, the named control becomes the event target with an empty argument,
    ''' and the fields are posted to the form's HTML-decoded action URL.
    ''' </summary>
    Private Shared Function PostBack(visitor As Visitor, page As SiteResponse, target As String, fields As Dictionary(Of String, String)) As SiteResponse
        ' The caller's dictionary is changed in place, so each call should pass a fresh one to
        ' keep earlier values out of the post.
        fields("__VIEWSTATE") = page.FieldValue("id=""__VIEWSTATE"" value=""([^""]*)""")
        fields("__EVENTVALIDATION") = page.FieldValue("id=""__EVENTVALIDATION"" value=""([^""]*)""")
        fields("__EVENTTARGET") = target
        fields("__EVENTARGUMENT") = ""
        Return visitor.Visit(Attribute(page, "<form method=""post"" action=""([^""]*)"""), fields)
    End Function

    <Fact>
    Public Sub PagingShowsTheStoredImageAndTextOfPageTwo()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' The short page URL leads to DocView.aspx with the page number, as the visitor's final
        ' URL shows.
        Dim page As SiteResponse = visitor.Visit("doc/13/Page2.aspx?repo=Sample&dbid=0")
        Assert.StartsWith("DocView.aspx?id=13&page=2", visitor.Url)
        ' Page 2's text is in the page, and text from another page of the document is not.
        Assert.Contains("3. The new warehouse opens in June.", page.Body)
        Assert.DoesNotContain("The supplier audit is finished.", page.Body)
        ' The link to the next page uses the same short form, for page 3.
        Assert.Contains("/WebLink/doc/13/Page3.aspx?", page.Body)

        ' The page image URL is read from the img element's src, decoded, and then requested.
        Dim image As SiteResponse = visitor.Visit(Attribute(page, "<img src=""([^""]*)"" id=""TheImageDisplay_PageImage"""))
        Assert.Equal("image/png", image.Header("Content-Type"))
        ' The served PNG matches page 2's stored image and differs from page 1's, so the handler
        ' picked the requested page.
        Assert.True(SamePixels(image.Bytes, Path.Combine(Sample, "pages", "13-2.png")))
        Assert.False(SamePixels(image.Bytes, Path.Combine(Sample, "pages", "13-1.png")))
    End Sub

    <Fact>
    Public Sub TileOfThePageIsCutFromItsStoredImage()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' Requests the tile at x 0 and y 0 of document 13's second page. Its content is checked
        ' against the stored page image below.
        Dim tile As SiteResponse = visitor.Visit("TileData.aspx?x=0&y=0&scale=10000&ro=0&docId=13&pageNum=2&pageID=13-2&repo=Sample&dbid=0")
        Assert.Equal("image/png", tile.Header("Content-Type"))
        Using served As New Bitmap(New MemoryStream(tile.Bytes)), stored As New Bitmap(Path.Combine(Sample, "pages", "13-2.png"))
            Dim darkServed As Integer = 0, darkStored As Integer = 0
            ' Counting covers only the area both images share, since the tile and the page need
            ' not be the same size.
            For y As Integer = 0 To Math.Min(served.Height, stored.Height) - 1
                For x As Integer = 0 To Math.Min(served.Width, stored.Width) - 1
                    ' A served pixel counts as dark only if it is not fully transparent, because
                    ' transparent black has brightness 0. Stored pixels are counted without that
                    ' check.
                    If served.GetPixel(x, y).GetBrightness() < 0.5F AndAlso served.GetPixel(x, y).A > 0 Then darkServed += 1
                    If stored.GetPixel(x, y).GetBrightness() < 0.5F Then darkStored += 1
                Next
            Next
            ' If the stored image had no dark pixels, the equality below would hold trivially.
            Assert.True(darkStored > 0)
            ' Equal dark counts over the shared area show that the tile carries the page's content
            ' there. Positions are not compared.
            Assert.Equal(darkStored, darkServed)
        End Using
    End Sub

    <Fact>
    Public Sub FieldPanelShowsTheDocumentsFieldValues()
        Dim page As SiteResponse = Visitor.SignedIn("admin", "admin").Visit("DocView.aspx?id=10&page=1")
        ' Singleline lets . cross line breaks. The lazy .*? stops at the first closing span after
        ' the Template div, so only the field panel is searched.
        Dim fields As String = Regex.Match(page.Body, "<div class=""Template"">.*?</span>", RegexOptions.Singleline).Value
        Assert.Contains("Template : Invoice", fields)
        ' Each row is a field name and its value. The panel renders each value followed by a
        ' space, which the assertion below includes.
        Dim expected As String(,) = {{"Customer", "Acme Corporation"}, {"Amount", "1250.00"}, {"Invoice Date", "3/15/2024"}, {"Status", "Paid"}, {"Department", "Purchasing"}}
        For i As Integer = 0 To expected.GetLength(0) - 1
            Assert.Contains("<div class=""FieldDisplayName"">" & expected(i, 0) & "</div><div class=""FieldDisplayValue"">" & expected(i, 1) & " </div>", fields)
        Next
    End Sub

    <Fact>
    Public Sub TagLinkAndVersionPanelsShowTheDocumentsTagsAndLinks()
        Dim page As SiteResponse = Visitor.SignedIn("admin", "admin").Visit("DocView.aspx?id=10")
        ' The tag panel shows Confidential with its comment, and no tag named Reviewed is shown.
        Assert.Matches("<div class=""TagRow1"">.*?</span>Confidential</div><div class=""TagRow2"">Contains prices </div>", page.Body)
        Assert.DoesNotContain(">Reviewed<", page.Body)
        ' The delivery note links to the invoice: the invoice, its link's target, shows it too.
        Assert.Matches("Link type : Supported document</div></div><div class=""LinkEntryRow2""><a href=""/WebLink/doc/12/Page1.aspx\?dbid=0&amp;repo=Sample"">.*?<span>Delivery note 1001</span>", page.Body)
        ' Only the presence of the versions panel is checked, not its contents.
        Assert.Contains("<div class=""Versions"">", page.Body)
    End Sub

    <Fact>
    Public Sub MobileBrowserIsShownTheMobilePage()
        ' A visitor built with the phone user agent signs in through the same licence sign-in page
        ' before asking for the document.
        Dim visitor As New Visitor(Mobile)
        visitor.Visit("SignInBehindLicence.aspx?user=admin&password=admin")
        Dim page As SiteResponse = visitor.Visit("DocView.aspx?id=13&page=2")
        ' The same DocView URL yields the mobile page, recognisable by a form that posts to
        ' DocViewM.aspx with the id and page kept.
        Assert.Contains("action=""DocViewM.aspx?id=13&amp;page=2""", page.Body)
        Assert.Contains("id=""ZoomDropDown""", page.Body)
        ' The mobile image URL ends with m=1 after the repository parameters.
        Assert.Contains("PageImageData.aspx?dId=13&pageNum=2&scale=10000&ann=1&dbid=0&repo=Sample&m=1", page.Body)
        Assert.Contains("3. The new warehouse opens in June.", page.Body)
    End Sub

    <Fact>
    Public Sub ThumbnailsAreServedForEachPage()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim page As SiteResponse = visitor.Visit("DocView.aspx?id=13&page=2")
        ' The thumbnail script is constructed for document 13 with 3, matching the last page
        ' linked earlier, and its repository parameters.
        Assert.Contains("new ThumbDisplay8s(""TheThumbDisplay_DisplayDiv"",""TheThumbDisplay_ctl02"",13,3,""dbid=0&repo=Sample"")", page.Body)
        ' The placeholder shown while thumbnails load is read from the script variable
        ' dummyThumbUrl. It is 87 by 112 pixels.
        Dim loading As SiteResponse = visitor.Visit(page.FieldValue("dummyThumbUrl = '([^']*)'"))
        Using image As New Bitmap(New MemoryStream(loading.Bytes))
            Assert.Equal(New Size(87, 112), image.Size)
        End Using
        ' The page image reduced by the document exporter: its longer side is 120 pixels.
        Dim thumb As SiteResponse = visitor.Visit("ThumbnailImageData.aspx?dId=13&pageNum=2&dbid=0&repo=Sample")
        Using image As New Bitmap(New MemoryStream(thumb.Bytes)), stored As New Bitmap(Path.Combine(Sample, "pages", "13-2.png"))
            Assert.Equal(120, image.Width)
            ' The height follows the stored page's proportions. A 1200 by 1600 page, for example,
            ' gives 120 by 160.
            Assert.Equal(CInt(Math.Round(120.0 * stored.Height / stored.Width)), image.Height)
        End Using
        ' The tiling viewer's thumbnail handler, which reads the visitor's session as well: the page's thumbnail as a PNG.
        Using image As New Bitmap(New MemoryStream(visitor.Visit("ThumbnailData.aspx?i=13&p=2").Bytes))
            ' RawFormat confirms that the bytes decoded as a PNG rather than another image type.
            Assert.Equal(Imaging.ImageFormat.Png, image.RawFormat)
            Assert.Equal(120, image.Width)
        End Using
    End Sub

    <Fact>
    Public Sub AnnotationsOfAPageAreListedAndItsAttachmentDownloads()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim page As SiteResponse = visitor.Visit("DocView.aspx?id=10&page=2")
        Assert.Contains("<div class=""AnnotationsDisplayTitle"">Highlight</div>", page.Body)
        Assert.Contains("<div class=""AnnotationsDisplayComment"">Amount checked</div>", page.Body)
        ' The attachment link is captured without the site's virtual directory prefix, so the
        ' visitor can request it relative to the site.
        Dim link As String = Attribute(page, "<div class=""AnnotationsDisplayAttachment""><a href=""/WebLink/([^""]*)""")
        Assert.Equal("doc/10/Attachment2-1.aspx?dbid=0", link)

        ' The annotation data script for the same page names the attachment's file and links to
        ' the same URL.
        Dim info As SiteResponse = visitor.Visit("Annotations.js?i=10&p=2&dbid=0&repo=Sample")
        Assert.Contains("""AnnFileName"":""remittance.txt""", info.Body)
        Assert.Contains("""AnnLinkRef"":""/WebLink/doc/10/Attachment2-1.aspx?dbid=0""", info.Body)

        Dim attachment As SiteResponse = visitor.Visit(link)
        ' The download equals the stored file byte for byte, and its Content-Disposition header
        ' names the file.
        Assert.Equal(File.ReadAllBytes(Path.Combine(Sample, "files", "remittance.txt")), attachment.Bytes)
        Assert.Contains("filename=""remittance.txt""", attachment.Header("Content-Disposition"))
    End Sub

    <Fact>
    Public Sub StickyNoteOfAPageIsShown()
        Dim page As SiteResponse = Visitor.SignedIn("admin", "admin").Visit("DocView.aspx?id=10&page=1")
        Assert.Equal(200, page.Status)
        ' The note's text is rendered in a label that follows an empty div of the same class.
        Assert.Contains("<div class=""StickyNoteDisplayHeader"">Sticky note 1</div><div class=""StickyNoteDisplayText""></div><label class=""StickyNoteDisplayText"">Paid on 10 April 2024</label>", page.Body)
    End Sub

    <Fact>
    Public Sub PageTextMarksAnnotationsAndSearchHits()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' With showAnn=1, the highlighted amount is wrapped in a span with a yellow background.
        ' The request with showAnn=0 below loses that highlight.
        Dim text As SiteResponse = visitor.Visit("PageTextData.aspx?i=10&p=2&dbid=0&r=Sample&showAnn=1")
        Assert.Contains("Total amount due: </span><span style=""color:#000000;background-color:#FFFF00;"">1250.00</span>", text.Body)
        Dim plain As SiteResponse = visitor.Visit("PageTextData.aspx?i=10&p=2&dbid=0&r=Sample&showAnn=0")
        Assert.DoesNotContain("background-color:#FFFF00", plain.Body)

        ' A search run through the search service hands out its handle; the document page and its text mark its hits.
        Dim listing As SiteResponse = visitor.PostJson("SearchService.ashx/GetSearchListing", "{""repoName"":""Sample"",""searchSyn"":""{LF:Basic~=\""warehouse\""}"",""searchUuid"":"""",""sortColumn"":"""",""startIdx"":0,""endIdx"":20,""getNewListing"":true,""sortOrder"":0,""displayInGridView"":false}")
        ' The handle for the search's later requests is read from the listing's searchUUID field.
        Dim handle As String = listing.FieldValue("""searchUUID"":""([^""]*)""")
        Assert.NotNull(handle)
        Dim page As SiteResponse = visitor.Visit("DocView.aspx?id=13&page=2&searchhandle=" & handle)
        ' The page image request carries the handle as its search parameter.
        Assert.Contains("&search=" & handle, Attribute(page, "<img src=""([^""]*)"" id=""TheImageDisplay_PageImage"""))
        Dim hits As SiteResponse = visitor.Visit("PageTextData.aspx?i=13&p=2&dbid=0&r=Sample&showAnn=1&search=" & handle)
        ' On the text page, the hit is wrapped in a span that has attributes.
        Assert.Matches("<span [^>]*>warehouse</span>", hits.Body)
    End Sub

    <Fact>
    Public Sub AnnotationCheckboxPostBackHidesTheAnnotations()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim page As SiteResponse = visitor.Visit("DocView.aspx?id=10&page=2")
        Assert.Contains("ann=1", Attribute(page, "<img src=""([^""]*)"" id=""TheImageDisplay_PageImage"""))
        ' The checkbox is the event target but is given no field. An unchecked box sends nothing
        ' in a form post, so the page sees it cleared.
        Dim unchecked As SiteResponse = PostBack(visitor, page, "ShowAnnotationsCheck", New Dictionary(Of String, String))
        ' After the postback, the image URL asks for ann=0 and the checkbox is rendered without
        ' checked.
        Assert.Contains("ann=0", Attribute(unchecked, "<img src=""([^""]*)"" id=""TheImageDisplay_PageImage"""))
        Assert.DoesNotContain("id=""ShowAnnotationsCheck"" type=""checkbox"" name=""ShowAnnotationsCheck"" checked", unchecked.Body)
    End Sub

    <Fact>
    Public Sub ElectronicFileDownloadsWithItsStoredBytesAndTypeOnceTheExportReasonIsGiven()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim stored As Byte() = File.ReadAllBytes(Path.Combine(Sample, "files", "price-list.pdf"))
        ' The sample repository has export reasons, so the handler asks for one first; its script gets a key from
        ' ExportReason.aspx and requests the file again with it.
        Dim prompt As SiteResponse = visitor.Visit("ElectronicFile.aspx?docid=15&dbid=0&repo=Sample")
        ' The first request answers with the reason prompt, which lists the repository's export
        ' reasons as OPTION elements.
        Assert.Contains("<OPTION Value='1'>Customer request</OPTION>", prompt.Body)
        ' ExportReason.aspx takes reason 1 and a comment and answers with a numeric key inside the
        ' div whose id is key.
        Dim key As String = visitor.Visit("ExportReason.aspx?DOCID=15&id=1&Comment=check&dbid=0&repo=Sample").FieldValue("<div id=""key"">(\d+)</div>")
        Dim download As SiteResponse = visitor.Visit("ElectronicFile.aspx?key=" & key & "&docid=15&dbid=0&repo=Sample")
        Assert.Equal("application/pdf", download.Header("Content-Type"))
        ' With the key, the handler sends the stored PDF unchanged, typed as application/pdf.
        Assert.Equal(stored, download.Bytes)
        ' The key serves once.
        Assert.Contains("<OPTION Value='1'>", visitor.Visit("ElectronicFile.aspx?key=" & key & "&docid=15&dbid=0&repo=Sample").Body)

        ' The embedded PDF viewer reads byte ranges.
        visitor.RequestHeaders.Add("Range: bytes=0-9")
        ' The Range header is added to the visitor's own headers rather than to one request. With
        ' pdfView=1, the bytes are sent without a key.
        Dim range As SiteResponse = visitor.Visit("ElectronicFile.aspx?pdfView=1&docid=15&dbid=0&repo=Sample")
        ' The answer is 206 with Content-Range naming the inclusive range 0-9 and the file's total
        ' length.
        Assert.Equal(206, range.Status)
        Assert.Equal("bytes 0-9/" & stored.Length, range.Header("Content-Range"))
        Assert.Equal(stored.Take(10).ToArray(), range.Bytes)

        ' A user without the export right is sent neither the file nor its preview.
        Dim viewer As Visitor = Visitor.SignedIn("viewer", "viewer")
        ' The refusal is a plain text body that names the user.
        Assert.Equal("User viewer does not have permission to export the electronic file.", viewer.Visit("ElectronicFile.aspx?pdfView=1&docid=15&dbid=0&repo=Sample").Body)
    End Sub

    <Fact>
    Public Sub ElectronicFileServesSeveralRangesAsExactParts()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        Dim stored As Byte() = File.ReadAllBytes(Path.Combine(Sample, "files", "price-list.pdf"))
        ' Two ranges in one header make the answer multipart/byteranges, with each part carrying
        ' its own Content-Range.
        visitor.RequestHeaders.Add("Range: bytes=0-9,20-29")
        Dim ranges As SiteResponse = visitor.Visit("ElectronicFile.aspx?pdfView=1&docid=15&dbid=0&repo=Sample")
        Assert.Equal(206, ranges.Status)
        ' The boundary is taken from the Content-Type header, and the parts are split on it below.
        Dim boundary As String = Regex.Match(ranges.Header("Content-Type"), "^multipart/byteranges; boundary=(.+)$").Groups(1).Value
        Assert.NotEmpty(boundary)
        ' Each part's data runs from the blank line after its headers to the line break before the next boundary
        ' (Latin-1 keeps one character per byte).
        Dim body As String = Encoding.GetEncoding("ISO-8859-1").GetString(ranges.Bytes)
        ' For each part, the regex captures the start offset and the data up to the CRLF before
        ' the next boundary marker. Lazy matching stops the data at the first such marker.
        Dim parts As MatchCollection = Regex.Matches(body, "Content-Range: bytes (\d+)-\d+/\d+\r\n\r\n([\s\S]*?)\r\n--" & Regex.Escape(boundary))
        ' The parts come in the order requested, starting at offsets 0 and 20.
        Assert.Equal({"0", "20"}, parts.Cast(Of Match)().Select(Function(p) p.Groups(1).Value).ToArray())
        For Each part As Match In parts
            ' Each part equals ten stored bytes from its start. The part at 20, for example, holds
            ' bytes 20 to 29 of the file.
            Assert.Equal(stored.Skip(CInt(part.Groups(1).Value)).Take(10).ToArray(), Encoding.GetEncoding("ISO-8859-1").GetBytes(part.Groups(2).Value))
        Next
    End Sub

    <Fact>
    Public Sub MediaHandlerRefusesADocumentThatIsNoMedia()
        ' Document 15 is the stored PDF price list, not audio or video, so the handler answers 500
        ' with a plain text message.
        Dim answer As SiteResponse = Visitor.SignedIn("admin", "admin").Visit("mediahandler.ashx?id=15&dbid=0&repo=Sample")
        Assert.Equal(500, answer.Status)
        Assert.Equal("Not a HTML5 audio/video", answer.Body)
    End Sub

    <Fact>
    Public Sub EmailPreviewShowsTheMessage()
        Dim preview As SiteResponse = Visitor.SignedIn("admin", "admin").PostJson("DocumentService.ashx/GetEmailPreview", "{""repoName"":""Sample"",""docId"":16,""maxLength"":1000}")
        ' The received value is empty for this message, and the from and to values are plain
        ' display names.
        Assert.Contains("""from"":""Sales Desk"",""received"":"""",""to"":""Purchasing""", preview.Body)
        Assert.Contains("""subject"":""Order confirmation 5521""", preview.Body)
        Assert.Contains("""body"":""Hello,", preview.Body)
        Assert.Contains("we confirm your order 5521: 40 steel brackets", preview.Body)
        ' An empty error string accompanies the successful preview.
        Assert.Contains("""error"":""""", preview.Body)
    End Sub

    <Fact>
    Public Sub DocumentServiceDescribesTheDocumentForTheViewer()
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' The basic info carries the document's name, its field values and its links, where the
        ' linked delivery note appears.
        Dim info As String = visitor.PostJson("DocumentService.ashx/GetBasicDocumentInfo", "{""repoName"":""Sample"",""entryId"":10}").Body
        Assert.Contains("""name"":""Invoice 1001""", info)
        Assert.Contains("{""name"":""Invoice Date"",""values"":[""3/15/2024""]", info)
        Assert.Contains("""name"":""Delivery note 1001""", info)
        Dim notes As String = visitor.PostJson("DocumentService.ashx/GetStickyNotesForPage", "{""repoName"":""Sample"",""documentId"":10,""pageNum"":1}").Body
        Assert.Contains("""annCurrentText"":""Paid on 10 April 2024""", notes)
        Dim attachments As String = visitor.PostJson("DocumentService.ashx/GetAttachmentAnnotationsForPage", "{""repoName"":""Sample"",""documentId"":10,""pageNum"":2}").Body
        Assert.Contains("""annLinkRef"":""/WebLink/doc/10/Attachment2-1.aspx?dbid=0&repo=Sample""", attachments.Replace("\u0026", "&"))
        Dim all As String = visitor.PostJson("DocumentService.ashx/GetAllAnnotations", "{""repoName"":""Sample"",""documentId"":10}").Body
        Assert.Contains("""annComments"":""Amount checked""", all)
        Dim text As String = visitor.PostJson("DocumentService.ashx/GetTextHtmlForPage", "{""repoName"":""Sample"",""documentId"":13,""pageNum"":2,""showAnn"":true,""searchUuid"":""""}").Body
        Assert.Contains("3. The new warehouse opens in June.", text)
        ' The listing starts at 1 and asks for up to 10 hits. The word is found once, on page 2.
        Dim hits As String = visitor.PostJson("DocumentService.ashx/GetContextHitListing", "{""repoName"":""Sample"",""entryId"":13,""count"":10,""start"":1,""search"":""warehouse""}").Body
        Assert.Contains("""total"":1,", hits)
        Assert.Contains("""pagenum"":2", hits)
        ' The highlight annotation covers characters 41 to 47 of page 2: the word "1250.00" on the page image.
        Dim words As String = visitor.PostJson("DocumentService.ashx/GetCoveredWordsByStartEndEx", "{""repoName"":""Sample"",""rangeInfos"":[{""docID"":10,""pageNum"":2,""startPos"":41,""endPos"":47}]}").Body
        ' Only the shape is checked: one range gives one list holding one rectangle with integer
        ' edges.
        Assert.Matches("\{""data"":\[\[\{""Top"":\d+,""Bottom"":\d+,""Left"":\d+,""Right"":\d+\}\]\]\}", words)
        Assert.Contains("{""data"":true}", visitor.PostJson("DocumentService.ashx/HasPrintRights", "{""repoName"":""Sample""}").Body)
        ' showAnnotations comes back as the string 1, not as a boolean.
        Assert.Contains("""showAnnotations"":""1""", visitor.PostJson("DocumentService.ashx/GetDocViewerSettings", "{""vdirName"":""WebLink"",""repoName"":""Sample""}").Body)
    End Sub

    <Fact>
    Public Sub DocumentWithoutASignInGoesToTheSignInPage()
        ' A browser passes the cookie check on the way; a search engine's crawler is shown the sign-in page at once,
        ' transferred there from the document page (with the repository named, the page has a connection that is
        ' not signed in).
        For Each userAgent As String In {Visitor.Browser, SearchEngine}
            ' The same document is asked for with and without the repository and database id in
            ' the URL.
            For Each url As String In {"DocView.aspx?id=10&page=2&repo=Sample&dbid=0", "DocView.aspx?id=10&page=2"}
                ' Each combination starts with a new Visitor, so no cookies from an earlier
                ' iteration carry over.
                Dim visitor As New Visitor(userAgent)
                Dim page As SiteResponse = visitor.Visit(url)
                Assert.Equal(200, page.Status)
                ' Every combination renders the sign-in control and none of the document's
                ' content.
                Assert.Contains("TheLoginInterface", page.Body)
                Assert.DoesNotContain("Invoice 1001", page.Body)
            Next
        Next
    End Sub

    <Fact>
    Public Sub DocumentTheUserMayNotReadGivesThePagesAccessMessageAndNoContents()
        ' The reader may browse Invoice 1002 but not read it: the document page (and its mobile form, which checks
        ' another right) says so, and the repository refuses the handlers its page image and text.
        Dim visitor As Visitor = Visitor.SignedIn("reader", "reader")
        ' Requests from another machine's address are given the pages' error page, which carries
        ' the message tested here.
        visitor.RemoteAddress = ElsewhereAddress
        Dim message As String = "<h1 id=""ErrorMsg"" class=""ErrorMsg"">You do not have permission to view entry Invoice 1002.</h1>"
        Assert.Contains(message, visitor.Visit("DocView.aspx?id=11").Body)
        ' The phone visitor also comes from the other address and signs in on its own.
        Dim phone As New Visitor(Mobile) With {.RemoteAddress = ElsewhereAddress}
        phone.Visit("SignInBehindLicence.aspx?user=reader&password=reader")
        ' The mobile form shows the same access message.
        Assert.Contains(message, phone.Visit("DocView.aspx?id=11").Body)

        ' The image handler answers a failure with no image data.
        Assert.Empty(visitor.Visit("PageImageData.aspx?dId=11&pageNum=1&scale=10000&ann=1&dbid=0&repo=Sample").Bytes)
        ' The text handler gives none of the document's text: a word from that text is absent.
        Assert.DoesNotContain("Globex", visitor.Visit("PageTextData.aspx?i=11&p=1&dbid=0&r=Sample&showAnn=1").Body)
        ' The administrator reads it.
        Dim admin As Visitor = Visitor.SignedIn("admin", "admin")
        ' The same requests made as the administrator show the document and its text, so the
        ' refusals above come from the reader's rights.
        Assert.Contains("Invoice 1002", admin.Visit("DocView.aspx?id=11").Body)
        Assert.Contains("Globex", admin.Visit("PageTextData.aspx?i=11&p=1&dbid=0&r=Sample&showAnn=1").Body)
    End Sub

    <Fact>
    Public Sub DocumentThatDoesNotExistGivesThePagesErrorForTheRepositorysNotFound()
        ' The repository answers a missing id with its not-found error (9001), which the page logs before it shows
        ' its error page.
        Dim visitor As Visitor = Visitor.SignedIn("admin", "admin")
        ' From another machine's address, the page shows its general error message rather than the
        ' repository's.
        visitor.RemoteAddress = ElsewhereAddress
        ' The log's current length marks where this request's entries begin, so older log text
        ' cannot satisfy the final assertion.
        Dim logStart As Integer = HostedSite.LogText.Length
        Dim page As SiteResponse = visitor.Visit("DocView.aspx?id=999")
        Assert.Equal(200, page.Status)
        Assert.Contains("<h1 id=""ErrorMsg"" class=""ErrorMsg"">An error occurred while processing your request.</h1>", page.Body)
        ' The repository's not-found message reaches the log even though the page shows only the
        ' general message.
        Assert.Contains("Entry 999 was not found.", HostedSite.LogText.Substring(logStart))
    End Sub
End Class
