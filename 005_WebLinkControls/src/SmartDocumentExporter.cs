using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using Obnevio.RepositoryAccess;
using Obnevio.DocumentServices;
using WebLinkCommon;

namespace WebLinkControls
{
    /// <summary>
    /// Wraps the DocumentExporter class by integrating it with the Internationalizer class,
    /// and WebLinkCommon.WLConnection class.  It also wraps some complex DocumentExporter functionality
    /// (Adding Tag/Group watermarks, Demo watermark, etc) into easy to use properties.
    /// </summary>
    public class SmartDocumentExporter
    {
        /// <summary>
        /// Underlying exporter; every option property below forwards to it, and watermarks
        /// accumulate in its Watermarks collection.
        /// </summary>
        private Obnevio.DocumentServices.DocumentExporter m_Exporter;
        private Obnevio.RepositoryAccess.PageSet m_pageSet;
        private Obnevio.RepositoryAccess.DocumentInfo m_docInfo;
        private WLConnection m_Conn;

        /// <summary>
        /// Kept locally because the exporter takes the whole array; each call re-sends the full
        /// list, so duplicates are kept as added.
        /// </summary>
        List<AnnotationType> m_excludedAnnTypes = new List<AnnotationType>();

        private bool m_ExportThumbnail;

        protected Internationalizer m_strings;

        /// <summary>
        /// Initialize a SmartDocumentExporter object.
        /// </summary>
        /// <param name="conn">A connection to the Document Server</param>
        public SmartDocumentExporter(WLConnection conn)
        {
            m_Conn = conn;
            m_Exporter = new Obnevio.DocumentServices.DocumentExporter();
            m_strings = conn.Strings;
        }

        public SmartDocumentExporter(WLConnection conn, Internationalizer strings)
        {
            m_Conn = conn;
            m_Exporter = new Obnevio.DocumentServices.DocumentExporter();
            m_strings = strings;
        }

        /// <summary>
        /// Set this object to export only a single page from a document.
        /// </summary>
        /// <param name="pagenum">Page number to export</param>
        public void SetExportPage(int pagenum)
        {
            // A one-page set; Export then takes the single-page path and writes that page only.
            m_pageSet = new Obnevio.RepositoryAccess.PageSet(new Obnevio.RepositoryAccess.PageRange(pagenum, pagenum));
        }

        /// <summary>
        /// Set this object to export a contiguous range of pages from a document.
        /// </summary>
        /// <param name="startpage">Start page export number</param>
        /// <param name="endpage">End page export number.</param>
        public void SetExportPageRange(int startpage, int endpage)
        {
            m_pageSet = new Obnevio.RepositoryAccess.PageSet(new Obnevio.RepositoryAccess.PageRange(startpage, endpage));
        }

        /// <summary>
        /// Set this object to export a non-contiguous range of pages from a document, defined by a list of pages to export
        /// </summary>
        /// <param name="pageList">List of page numbers to export</param>
        public void SetExportPageRange(List<int> pageList)
        {
            m_pageSet = new Obnevio.RepositoryAccess.PageSet(pageList);
        }

        /// <summary>
        /// Specify the document to export from.
        /// </summary>
        /// <param name="docInfo">DocumentInfo object of the document</param>
        public void SetSourceDocument(Obnevio.RepositoryAccess.DocumentInfo docInfo)
        {
            m_docInfo = docInfo;
            // Resets the page set to the whole document, so page selections must be made after
            // choosing the source document.
            SetExportPageRange(1, docInfo.PageCount);
        }

        public void SetPageExportedCallback(Obnevio.DocumentServices.DocumentExporter.PageExportedEventHandler eventHandler)
        {
            // Handlers are only ever added, so calling this twice raises each page event twice.
            m_Exporter.PageExported += eventHandler;   
        }

        /// <summary>
        /// Export the document to a file
        /// </summary>
        /// <param name="filename">Filename to save to</param>
        public void ExportToFile(string filename)
        {
            // No page set or an empty one writes nothing and leaves no file.
            if ((m_pageSet == null) || (m_pageSet.GetTotalPageCount() == 0))
                return;

            // More than one page uses the multi-page export; a single page uses ExportPage with
            // the start of the first range.
            if (m_pageSet.GetTotalPageCount() > 1)
            {
                m_Exporter.ExportPages(m_docInfo, m_pageSet, filename);
            }
            else
            {
                m_Exporter.ExportPage(m_docInfo, m_pageSet[0].Start, filename);
            }
        }

        /// <summary>
        /// Export the document to a byte array
        /// </summary>
        /// <returns>byte array of exported document image</returns>
        public object Export()
        {
            // Returns null rather than an empty array when there is nothing to export.
            if ((m_pageSet == null) || (m_pageSet.GetTotalPageCount() == 0))
                return null;
            // The Thumbnail flag redirects the whole export to ExportThumbnails, ignoring the page
            // image path below.
            if (m_ExportThumbnail)
            {
                return ExportThumbnails();
            }

            byte[] ret;
            using (MemoryStream ms = new MemoryStream())
            {
                if (m_pageSet.GetTotalPageCount() > 1)
                {
                    m_Exporter.ExportPages(m_docInfo, m_pageSet, ms);
                }
                else
                {
                    m_Exporter.ExportPage(m_docInfo, m_pageSet[0].Start, ms);
                }
                // ToArray copies the buffer before the stream is disposed at the end of the using
                // block.
                ret = ms.ToArray();
            }
            return ret;
        }

        /// <summary>
        /// Export a thumbnail of a document to a byte array
        /// </summary>
        /// <returns>byte array of exported thumbnail image</returns>
        public object ExportThumbnails()
        {
            if ((m_pageSet == null) || (m_pageSet.GetTotalPageCount() == 0))
                return null;
            if ((m_pageSet == null) || (m_pageSet.GetTotalPageCount() == 0))
                return null;

            byte[] ret;
            using (MemoryStream ms = new MemoryStream())
            {
                if (m_pageSet.GetTotalPageCount() > 1)
                {
                    m_Exporter.ExportThumbnails(m_docInfo, m_pageSet, ms);
                }
                else
                {
                    m_Exporter.ExportThumbnail(m_docInfo, m_pageSet[0].Start, ms);
                }
                ret = ms.ToArray();
            }
            return ret;
        }

        /// <summary>
        /// Export a document to a PDF file, with given options.
        /// </summary>
        /// <param name="options">PDF Export Options</param>
        /// <param name="filename">Location to save PDF file</param>
        public void ExportPdfToFile(PdfExportOptions options, string filename)
        {
            // Unlike the image exports, the page set is passed as is, with no null or empty check
            // here.
            m_Exporter.ExportPdf(m_docInfo, m_pageSet, options, filename);
        }

        /// <summary>
        /// Export a document to a PDF file in a stream, with given options.
        /// </summary>
        /// <param name="options">PDF Export Options</param>
        /// <param name="stream">Stream to write PDF file to</param>
        public void ExportPdf(PdfExportOptions options, Stream stream)
        {
            m_Exporter.ExportPdf(m_docInfo, m_pageSet, options, stream);
        }

        /// <summary>
        /// Including annotations when exporting
        /// </summary>
        public bool IncludeAnnotations
        {
            get { return m_Exporter.IncludeAnnotations; }
            set { m_Exporter.IncludeAnnotations = value; }
        }

        /// <summary>
        /// Export page thumbnails only
        /// </summary>
        public bool Thumbnail
        {
            get { return m_ExportThumbnail; }
            set { m_ExportThumbnail = value; }
        }

        /// <summary>
        /// Get or set the output image format of exported documents.
        /// </summary>
        public DocumentPageFormat PageFormat
        {
            get { return m_Exporter.PageFormat; }
            set { m_Exporter.PageFormat = value; }
        }

        /// <summary>
        /// Scale factor
        /// </summary>
        public int ScaleFactor
        {
            get { return m_Exporter.ScaleFactor; }
            set
            {
                // Zero maps to 10000; other values are clamped to 100..10000, e.g. 50 becomes 100
                // and 20000 becomes 10000.
                if (value == 0)
                    m_Exporter.ScaleFactor = 10000;
                else if (value < 100)
                    m_Exporter.ScaleFactor = 100;
                else if (value > 10000)
                    m_Exporter.ScaleFactor = 10000;
                else
                    m_Exporter.ScaleFactor = value;
            }
        }

        /// <summary>
        /// Degree of rotation
        /// </summary>
        public int RotationAngle
        {
            set { m_Exporter.RotationAngle = value; }
        }

        /// <summary>
        /// Blackout redactions when exporting images
        /// </summary>
        public bool BlackoutRedactions
        {
            get { return m_Exporter.BlackoutRedactions; }
            set { m_Exporter.BlackoutRedactions = value; }
        }

        /// <summary>
        /// Bits per pixel for image output
        /// </summary>
        public int BitsPerPixel
        {
            get { return m_Exporter.BitsPerPixel; }
            set { m_Exporter.BitsPerPixel = value; }
        }

        public void AddSearchHitHighlights(SearchHitHighlightReader highlights, Obnevio.RepositoryAccess.Common.LfColor color)
        {
            m_Exporter.AddSearchHitHighlights(highlights, color);
        }

        /// <summary>
        /// Add a custom watermark to exported images
        /// </summary>
        /// <param name="wm">Custom watermark specification</param>
        public void AddWatermark(Obnevio.DocumentServices.WatermarkSpecification wm)
        {
            m_Exporter.Watermarks.Add(wm);
        }

        public void ExcludeAnnotationType(AnnotationType annType)
        {
            m_excludedAnnTypes.Add(annType);
            m_Exporter.ExcludedAnnotationTypes = m_excludedAnnTypes.ToArray();
        }

        #region Watermarks

        /// <summary>
        /// Internal Method for checking for any tag watermarks and
        /// creating the corresponding DocumentServices.WatermarkSpecification objects
        /// to be applied to exported document.
        /// </summary>
        private void CreateTagWatermarks()
        {
            // Tag watermarks are added only when the server reports the "Watermark" feature.
            if (!m_Conn.Session.Repository.GetServer().Features.Contains("Watermark"))
                return;

            TagWatermarkCollection twms = m_docInfo.GetTagWatermarks();
            if (twms.Count > 0)
            {
                foreach (TagWatermark twm in twms)
                {
                    Obnevio.DocumentServices.WatermarkSpecification watermark = new Obnevio.DocumentServices.WatermarkSpecification();
                    watermark.Text = twm.WatermarkText;
                    watermark.Angle = twm.WatermarkRotation;
                    watermark.Span = twm.WatermarkTextSize;
                    watermark.HeaderScale = 0;
                    watermark.HeaderText = "";
                    watermark.FooterScale = 0;
                    watermark.FooterText = "";
                    // A non-positive tag intensity falls back to 30.
                    watermark.Intensity = twm.WatermarkIntensity > 0 ? twm.WatermarkIntensity : 30;
                    watermark.Position = twm.WatermarkPosition;
                    m_Exporter.Watermarks.Add(watermark);
                }
            }
        }

        /// <summary>
        /// Internal method to create a watermark warning if the current
        /// session has a Demonstration license.
        /// </summary>
        private void CreateDemoLicWatermark()
        {
            ICollection<string> theFeatures = m_Conn.Session.Repository.GetServer().Features;

            LicenseInfo licInfo = License.LicenseInfo;
            bool watermarkNeededByFeatures = false;
            foreach (string feature in theFeatures)
            {
                if (feature.Equals("Demo"))
                {
                    watermarkNeededByFeatures = true;
                }
            }

            // A demo watermark is added if the server lists "Demo", the licence is demo, or its
            // product id is 19.
            if (watermarkNeededByFeatures || licInfo.IsDemo || licInfo.ProductId == 19)
            {
                Obnevio.DocumentServices.WatermarkSpecification watermark = new Obnevio.DocumentServices.WatermarkSpecification();
                watermark.Text = m_strings.GetString("DEMONSTRATION_LICENSE");
                watermark.Angle = 0;
                watermark.Span = 50;
                watermark.HeaderScale = 0;
                watermark.HeaderText = "";
                watermark.FooterScale = 0;
                watermark.FooterText = "";
                // Position 5 in the same ypos * 3 + xpos scheme as WatermarkText, i.e. row 1,
                // column 2.
                watermark.Position = (Obnevio.RepositoryAccess.WatermarkPosition)(5);
                watermark.Intensity = m_Conn.GroupWatermarkIntensity;

                m_Exporter.Watermarks.Add(watermark);
            }
        }

        /// <summary>
        /// Setting this adds the group watermark (if the value is not empty) and then the tag and
        /// demo watermarks; every set appends again, so setting it twice duplicates them. Set it
        /// after SetSourceDocument so header and footer tokens and tag watermarks use the document.
        /// </summary>
        public string WatermarkText
        {
            set
            {
                WatermarkCollection wmCollection = m_Conn.Session.GetWatermarks();
                // As written, the condition holds whenever the value is not empty, whatever the
                // server features or session watermarks.
                if ((m_Conn.Session.Repository.GetServer().Features.Contains("Watermark") && wmCollection != null && wmCollection.Count > 0 && !string.IsNullOrEmpty(value))
                    || !string.IsNullOrEmpty(value))
                {
                    RepositoryOptions wm = new RepositoryOptions(m_Conn.Session);
                    Obnevio.DocumentServices.WatermarkSpecification watermark = new Obnevio.DocumentServices.WatermarkSpecification();
                    watermark.Text = value;
                    watermark.Angle = wm.WatermarkRotationAngle;
                    watermark.Span = wm.WatermarkPointSize;
                    watermark.HeaderScale = wm.WatermarkHeaderPointSize;
                    watermark.HeaderText = m_docInfo != null ? SystemTokenReplacer.ReplaceTokensInGroupWatermark(m_Conn.Session, m_docInfo.Id, wm.WatermarkHeader, m_strings) : wm.WatermarkHeader;
                    watermark.FooterScale = wm.WatermarkFooterPointSize;
                    watermark.FooterText = m_docInfo != null ? SystemTokenReplacer.ReplaceTokensInGroupWatermark(m_Conn.Session, m_docInfo.Id, wm.WatermarkFooter, m_strings) : wm.WatermarkFooter;
                    int xpos = wm.WatermarkXPosition;
                    int ypos = wm.WatermarkYPosition;
                    // Cell index in a 3x3 grid filled row by row, e.g. x 2, y 1 gives 5.
                    watermark.Position = (Obnevio.RepositoryAccess.WatermarkPosition)(ypos * 3 + xpos);
                    watermark.Intensity = m_Conn.GroupWatermarkIntensity;

                    m_Exporter.Watermarks.Add(watermark);
                }

                CreateTagWatermarks();
                CreateDemoLicWatermark();
            }
        }

        #endregion
    }
}
