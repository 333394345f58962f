/*
 * Runs the repository access layer end to end against the sample repository, logging in through
 * SampleRepository.Connect as "admin" or "reader", whose rights differ. Login, browsing, search,
 * page and field reading, trustee attributes and audit each have their own class. Every test opens
 * fresh sessions rather than sharing one. A search must be started with BeginRun before its
 * result, context-hit or highlight listings are read. Saved trustee attributes outlive the session
 * that saved them, and audit events are appended to audit.log in the repository's folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Principal;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Audit;
using Xunit;

namespace Obnevio.RepositoryAccess.Tests
{
    public class LoginTests
    {
        [Fact]
        public void GoodPasswordConnectsAndBadPasswordRaisesTheBadLoginCode()
        {
            // The reader account logs in but lacks the EdocExport feature right.
            Session session = SampleRepository.Connect("reader", "reader");
            Assert.True(session.IsConnected);
            Assert.Equal("reader", session.UserName);
            Assert.False(session.HasAllFeatureRights(FeatureRights.EdocExport));

            // 9010 is the code LoginInterface8 and RepositoryService read as a bad login.
            var ex = Assert.Throws<ObnevioRepositoryException>(() => SampleRepository.Connect("reader", "admin"));
            Assert.Equal(9010, ex.ErrorCode);
            // An unknown user gets the same 9010 as a wrong password, so the code does not tell
            // the two cases apart.
            ex = Assert.Throws<ObnevioRepositoryException>(() => SampleRepository.Connect("nobody", "reader"));
            Assert.Equal(9010, ex.ErrorCode);
        }

        [Fact]
        public void ASerializedCopyOfASessionLogsTheSessionOut()
        {
            // WLConnectionManager keeps the sessions serialized and later logs the copies out.
            Session session = SampleRepository.Connect("admin", "admin");
            // The BinaryFormatter round trip yields a separate Session object. The asserts below
            // require that logging out this copy also disconnects the original.
            var formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
            using (var stream = new MemoryStream())
            {
                formatter.Serialize(stream, new List<Session> { session });
                stream.Position = 0;
                var copies = (List<Session>)formatter.Deserialize(stream);
                Assert.True(copies[0].IsConnected);
                copies[0].LogOut();
            }
            // Once logged out, the original reports no connection, and a repository call such as
            // GetRootFolder throws NoConnectionException.
            Assert.False(session.IsConnected);
            Assert.Throws<NoConnectionException>(() => Folder.GetRootFolder(session));
        }

        [Fact]
        public void OnlyThisMachinesServerIsServed()
        {
            // A host other than localhost fails with an exception that IsDisconnected reports as a
            // lost connection. Localhost serves the single repository "Sample".
            var ex = Assert.Throws<ObnevioRepositoryException>(() => new Server("repo.example.com").GetRepositories());
            Assert.True(ex.IsDisconnected());
            Assert.Equal(new[] { "Sample" }, new Server("localhost").GetRepositories().Select(r => r.Name));
        }
    }

    public class BrowseTests
    {
        /// <summary>
        /// Reads the Name column of each row. Listing rows are numbered from 1 to RowCount, not
        /// from 0.
        /// </summary>
        private static List<string> Names(FolderListing listing)
        {
            return Enumerable.Range(1, listing.RowCount).Select(row => listing.GetDatumAsString(row, SystemColumn.Name)).ToList();
        }

        [Fact]
        public void FolderListingIsSortedByNameAndHidesFoldersTheUserMayNotRead()
        {
            Session admin = SampleRepository.Connect("admin", "admin");
            var settings = new EntryListingSettings();
            settings.AddColumn(SystemColumn.Name);
            settings.SetSortColumn(SystemColumn.Name, SortDirection.Ascending);
            Assert.Equal(new[] { "Correspondence", "HR", "Invoices" }, Names(Folder.GetRootFolder(admin).OpenFolderListing(settings)));

            settings.SetSortColumn(SystemColumn.Name, SortDirection.Descending);
            // With the sort flipped to descending, folder 2 lists "Invoice 1002" first.
            FolderListing invoices = Folder.GetFolderInfo(2, admin).OpenFolderListing(settings);
            Assert.Equal(new[] { "Invoice 1002", "Invoice 1001", "Delivery note 1001" }, Names(invoices));
            // GetDatum returns an object, so both sides are cast to int. Row 1 of the descending
            // listing is a document.
            Assert.Equal((int)EntryType.Document, (int)invoices.GetDatum(1, SystemColumn.EntryType));

            Session reader = SampleRepository.Connect("reader", "reader");
            // The reader's root listing leaves out HR. Reading entry 14 directly is refused with
            // 9013 rather than returning nothing.
            Assert.Equal(new[] { "Correspondence", "Invoices" }, Names(Folder.GetRootFolder(reader).OpenFolderListing(new EntryListingSettings())));
            var denied = Assert.Throws<ObnevioRepositoryException>(() => Entry.GetEntryInfo(14, reader));
            Assert.Equal(9013, denied.ErrorCode);
        }

        [Fact]
        public void ShortcutRowsCarryTheirTargetAndCanBeLeftOut()
        {
            Session admin = SampleRepository.Connect("admin", "admin");
            FolderInfo correspondence = Folder.GetFolderInfo(3, admin);
            FolderListing listing = correspondence.OpenFolderListing(new EntryListingSettings());
            // Correspondence lists four rows, one of them a shortcut that carries the name
            // "Invoice 1001".
            Assert.Equal(new[] { "Invoice 1001", "Meeting minutes", "Order confirmation 5521", "Price list" }, Names(listing));

            int shortcutRow = listing.GetRowNumberForName("Invoice 1001", 1);
            Assert.Equal((int)EntryType.Shortcut, (int)listing.GetDatum(shortcutRow, SystemColumn.EntryType));
            // LinkTo holds the target's id, 10, and LinkType holds the target's entry type;
            // TemplateName reads "Invoice" on the shortcut row.
            Assert.Equal(10, (int)listing.GetDatum(shortcutRow, SystemColumn.LinkTo));
            Assert.Equal((int)EntryType.Document, (int)listing.GetDatum(shortcutRow, SystemColumn.LinkType));
            Assert.Equal("Invoice", listing.GetDatumAsString(shortcutRow, SystemColumn.TemplateName));
            // A row that is not a shortcut has a null LinkTo, not 0.
            Assert.Null(listing.GetDatum(listing.GetRowNumberForName("Price list", 1), SystemColumn.LinkTo));

            // Turning IncludeShortcuts off drops the shortcut row, so the four rows become 3.
            Assert.Equal(3, correspondence.OpenFolderListing(new EntryListingSettings { IncludeShortcuts = false }).RowCount);
        }
    }

    public class SearchTests
    {
        /// <summary>
        /// Runs the command and returns the ids of all result rows sorted ascending. The expected
        /// ids can therefore be written in order, whatever order the listing uses.
        /// </summary>
        private static int[] Run(Session session, string command, string dateFormat = null)
        {
            var search = new Search(session, command) { DateFormat = dateFormat };
            search.BeginRun(true);
            using (SearchResultListing listing = search.GetResultListing(new SearchListingSettings()))
                return Enumerable.Range(1, listing.RowCount).Select(row => (int)listing.GetDatum(row, SystemColumn.Id)).OrderBy(id => id).ToArray();
        }

        // The commands are the ones the project's builders write: SearchForm joins the SearchElement*
        // commands with " & " (template, name, dates, tags, extension, text); DocBrowserSearch limits a
        // quick search with LF:LOOKIN; QueryAst writes the [] field and Basic forms.
        [Theory]
        [InlineData("{[Invoice]:[Customer]~=\"acme\"}", new[] { 10 })]
        [InlineData("{LF:Name=\"Invoice*\",type=\"D\"} & {[Invoice]:[Status]=\"Open\"}", new[] { 11 })]
        [InlineData("{[Invoice]:[Amount]>=\"1000\"}", new[] { 10 })]
        [InlineData("{LF:Created>=\"3/1/2024\",Created<=\"3/31/2024\"}", new[] { 10, 12, 16 })]
        [InlineData("{LF:Tags=\"Confidential\"}", new[] { 10 })]
        [InlineData("({LF:ext=\"pdf\"} | {LF:ext=\"eml\"})", new[] { 15, 16 })]
        [InlineData("({LF:Name=*,Type=DB} - {LF:Ext=*})", new[] { 10, 11, 12, 13, 14 })]
        [InlineData("acme", new[] { 10, 12, 13 })]
        [InlineData("(acme) & {LF:LOOKIN=\"\\Invoices\"}", new[] { 10, 12 })]
        [InlineData("\"warehouse opens\" | {[]:[Customer]=\"*globex*\"}", new[] { 11, 13 })]
        [InlineData("{LF:Basic ~= \"minutes\", option=\"NLT\"}", new[] { 13 })]
        public void SearchFindsExactlyTheMatchingSampleDocuments(string command, int[] expected)
        {
            // Each case runs as admin with the date format "MDY", matching dates in the commands
            // written month first, such as 3/31/2024.
            Assert.Equal(expected, Run(SampleRepository.Connect("admin", "admin"), command, "MDY"));
        }

        [Fact]
        public void SearchLeavesOutWhatTheUserMayNotReadAndRejectsBadSyntax()
        {
            // "salary" matches only entry 14, and only admin gets it. The reader's search drops
            // the hit instead of failing.
            Assert.Equal(new[] { 14 }, Run(SampleRepository.Connect("admin", "admin"), "salary"));
            Assert.Empty(Run(SampleRepository.Connect("reader", "reader"), "salary"));

            // 9084 is the code ResourceUtil shows as an invalid search term.
            var ex = Assert.Throws<ObnevioRepositoryException>(() => Run(SampleRepository.Connect("admin", "admin"), "{LF:Name=\"x\""));
            // The missing closing brace makes the command invalid.
            Assert.Equal(9084, ex.ErrorCode);
        }

        [Fact]
        public void TextHitsGiveContextAndPositionsOnThePage()
        {
            Session admin = SampleRepository.Connect("admin", "admin");
            // SearchFilterService quotes punctuation: 1250.00 becomes 1250"."00.
            var search = new Search(admin, "1250\".\"00");
            search.BeginRun(true);
            // A search that has run can be fetched again by its SearchUuid, and the same object
            // comes back, not a copy.
            Assert.Same(search, Search.Get(Guid.Parse(search.SearchUuid), admin));

            // There is one context hit, on page 2. Highlight1Offset and Highlight1Length mark the
            // match within Context.
            ContextHitListing hits = search.GetContextHitListing(10, 10);
            Assert.Equal(1, hits.RowCount);
            ContextHit hit = hits.GetContextHit(1);
            Assert.Equal(2, hit.PageNumber);
            Assert.Equal("1250.00", hit.Context.Substring(hit.Highlight1Offset, hit.Highlight1Length));

            SearchHitHighlight highlight = search.GetHitHighlights(10, 2).Single();
            string pageText = Document.GetDocumentInfo(10, admin).GetPageInfo(2).GetText();
            // PageOffset is where Context starts in the page text, so PageOffset plus
            // Highlight1Offset is the hit's TextOffset. For example, a context starting at 40 with
            // the match 12 into it gives 52.
            Assert.Equal(hit.PageOffset + hit.Highlight1Offset, highlight.TextOffset);
            Assert.Equal("1250.00", pageText.Substring(highlight.TextOffset, highlight.HitLength));
            // Page 1 of document 10 holds no hit, so its highlight list is empty.
            Assert.Empty(search.GetHitHighlights(10, 1));
        }
    }

    public class DocumentTests
    {
        [Fact]
        public void PageImageAndTextReadBack()
        {
            DocumentInfo doc = Document.GetDocumentInfo(13, SampleRepository.Connect("reader", "reader"));
            Assert.Equal(3, doc.PageCount);
            PageInfo page = doc.GetPageInfo(2);

            byte[] png;
            using (ObnevioReadStream image = page.ReadPagePart(PagePart.OriginalData, LocationDataFormat.NoLocation))
            using (var copy = new MemoryStream())
            {
                image.CopyTo(copy);
                png = copy.ToArray();
            }
            // The page image starts with the PNG signature bytes, and its length equals
            // ImageDataSize, so the stream holds the whole image and nothing more.
            Assert.Equal(new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G' }, png.Take(4).ToArray());
            Assert.Equal(page.ImageDataSize, png.Length);
            Assert.Equal(488, page.ImageWidth);
            Assert.Equal(328, page.ImageHeight);

            using (StreamReader text = page.ReadTextPagePart())
                Assert.StartsWith("MEETING MINUTES - page 2", text.ReadToEnd());

            WordLocationInfo warehouse = page.GetWordLocations().Single(w => w.word.Text == "warehouse");
            // The expected coordinates are written as sums: Left is 20 + 11 * 8 = 108 and Top is
            // 20 + 2 * 16 = 52.
            Assert.Equal(20 + 11 * 8, warehouse.rect.Left);
            Assert.Equal(20 + 2 * 16, warehouse.rect.Top);
        }

        [Fact]
        public void ElectronicFileFieldsTagsLinksAndAnnotationsReadBack()
        {
            Session admin = SampleRepository.Connect("admin", "admin");
            string contentType;
            DocumentInfo mail = Document.GetDocumentInfo(16, admin);
            using (var reader = new StreamReader(mail.ReadEdoc(out contentType)))
                Assert.Contains("Subject: Order confirmation 5521", reader.ReadToEnd());
            // The e-mail stored as an electronic file reports message/rfc822 and has no pages.
            Assert.Equal("message/rfc822", contentType);
            Assert.Equal(0, mail.PageCount);

            DocumentInfo invoice = Document.GetDocumentInfo(10, admin);
            FieldValueCollection fields = invoice.GetFieldValues();
            // Assert.Equal compares as object here, so the field must come back as a boxed
            // decimal; a double or a string holding 1250 would fail.
            Assert.Equal(1250.00m, fields["Amount"]);
            bool supplemental;
            // PositionOfField puts Status at position 3 and clears supplemental; Department comes
            // back flagged as supplemental.
            Assert.Equal(3, fields.PositionOfField("Status", out supplemental));
            Assert.False(supplemental);
            fields.PositionOfField("Department", out supplemental);
            Assert.True(supplemental);
            Assert.Equal(1, invoice.GetAssignedTags().Single().TagId);
            Assert.Equal(12, invoice.GetEntryLinks().Single().SourceId);
            Assert.Equal("CONFIDENTIAL", invoice.GetTagWatermarks().Single().WatermarkText);

            HighlightAnnotation highlight = (HighlightAnnotation)invoice.GetPageInfo(2).GetAnnotations().First(a => a.AnnotationType == AnnotationType.Highlight);
            // TextEnd is inclusive, hence the + 1. A highlight from 100 to 106 covers seven
            // characters, the length of "1250.00".
            Assert.Equal("1250.00", invoice.GetPageInfo(2).GetText().Substring(highlight.TextStart, highlight.TextEnd - highlight.TextStart + 1));
            Assert.Equal("#FFFF00", highlight.Color.ToString());
            Assert.Equal("admin", highlight.Creator.AccountName);
        }
    }

    public class TrusteeAndAuditTests
    {
        [Fact]
        public void SavedAttributesAreReadByTheNextSession()
        {
            Session first = SampleRepository.Connect("reader", "reader");
            // Read with the "[Settings]" prefix, the collection keeps the prefix in its keys. A
            // key with another prefix can still be added to it and is saved too.
            TrusteeAttributeCollection attributes = Trustee.GetAttributes(first.UserIdentity, "[Settings]", first);
            attributes["[Settings]EnableStemming"] = "True";
            attributes["[Other]Kept"] = "1";
            Assert.True(attributes.IsModified);
            attributes.Save();
            // Save clears IsModified.
            Assert.False(attributes.IsModified);

            Session second = SampleRepository.Connect("reader", "reader");
            TrusteeAttributeCollection settings = Trustee.GetAttributes(second.UserIdentity, "[Settings]", second);
            Assert.Equal("True", settings["[Settings]EnableStemming"]);
            // The prefix filters on reading: "[Other]Kept" is missing here but present when all
            // attributes are read.
            Assert.False(settings.ContainsKey("[Other]Kept"));
            Assert.True(Trustee.GetAttributes(second.UserIdentity, second).ContainsKey("[Other]Kept"));
            // Attributes belong to one identity. Admin's set, read through the reader's session,
            // lacks the reader's setting.
            Assert.False(Trustee.GetAttributes(SampleRepository.Connect("admin", "admin").UserIdentity, "[Settings]", second).ContainsKey("[Settings]EnableStemming"));

            settings.Remove("[Settings]EnableStemming");
            settings.Save();
            // Remove followed by Save deletes the attribute; afterwards the indexer gives null for
            // it instead of throwing.
            Assert.Null(Trustee.GetAttributes(second.UserIdentity, second)["[Settings]EnableStemming"]);
        }

        [Fact]
        public void AuditEventsAreRecordedInTheRepositoryFolder()
        {
            Session admin = SampleRepository.Connect("admin", "admin");
            var evt = new AuditEvent(AuditEventType.Export, admin) { AuditReasonId = 1, Comment = "for the auditor", Format = "pdf" };
            evt.ReportAuditEvent(Document.GetDocumentInfo(15, admin));

            // Last picks the newest line with this comment, so lines left by earlier runs do not
            // matter.
            string line = File.ReadAllLines(Path.Combine(SampleRepository.Folder, "Sample", "audit.log")).Last(l => l.Contains("for the auditor"));
            // Fields are tab-separated. After the first field, they are user, event type, entry
            // id, reason id, comment and format, in that order.
            Assert.Equal(new[] { "admin", "Export", "15", "1", "for the auditor", "pdf" }, line.Split('\t').Skip(1).ToArray());
            Assert.Equal("Customer request", new AuditReason(1, admin).ReasonText);
        }
    }
}
