using System;
using System.Collections.Generic;
using System.IO;
using Obnevio.RepositoryAccess;
using PdfSharp.Pdf.IO;
using WebLinkControls;
using Xunit;

namespace Obnevio.DocumentServices.Tests
{
    // The PDF job: SmartDocumentExporter (as PdfCreatorThread drives it) hands the pages to the
    // document export stand-in, which writes them through PDFsharp.
    public class PdfExportTests
    {
        // "Invoice 1001" of the sample repository has two pages.
        private const int TwoPageDocumentId = 10;

        [Fact]
        public void PdfExportOfTwoPageDocumentHasTwoPagesAndReportsEachPage()
        {
            // A connection as WLConnectionManager.Connect leaves it once past the licence check.
            var repoReg = new RepositoryRegistration(new Server("localhost"), "Sample");
            var session = new Session();
            session.LogIn("admin", "admin", repoReg);
            try
            {
                var conn = new WLConnection(null, session, repoReg, Guid.NewGuid().ToString("N"), null);
                DocumentInfo doc = Document.GetDocumentInfo(TwoPageDocumentId, session);

                var exporter = new SmartDocumentExporter(conn, null);
                exporter.SetSourceDocument(doc);
                exporter.BlackoutRedactions = true;
                exporter.IncludeAnnotations = true;
                exporter.SetExportPageRange(new List<int> { 1, 2 });
                var progress = new List<string>();
                exporter.SetPageExportedCallback((sender, e) => progress.Add(e.PageIndex + "/" + e.PageCount));

                byte[] pdf;
                using (var stream = new MemoryStream())
                {
                    exporter.ExportPdf(PdfExportOptions.Linearized, stream);
                    pdf = stream.ToArray();
                }

                using (var read = PdfReader.Open(new MemoryStream(pdf), PdfDocumentOpenMode.Import))
                {
                    Assert.Equal(2, read.PageCount);
                }
                Assert.Equal(new[] { "1/2", "2/2" }, progress);
            }
            finally
            {
                session.Close();
            }
        }
    }
}
