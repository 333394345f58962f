// Stand-in for the document export SDK's DocumentExporter: exports document pages as images (System.Drawing) or as a PDF (PDFsharp).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Obnevio.Imaging;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Common;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using PdfSharp.Pdf.Annotations;

namespace Obnevio.DocumentServices
{
    /// <summary>
    /// Exports pages of a repository document. A page is its image (or, without one, its text),
    /// with the search hits added, the annotations when IncludeAnnotations is set (less
    /// ExcludedAnnotationTypes), the redactions blacked out when BlackoutRedactions is set, and
    /// the watermarks. One page becomes an image in PageFormat, several pages a multi-page TIFF.
    /// </summary>
    public class DocumentExporter
    {
        public delegate void PageExportedEventHandler(object sender, PageExportedEventArgs e);

        /// <summary>
        /// Raised after each page of a multi-page or PDF export.
        /// </summary>
        public event PageExportedEventHandler PageExported;

        // Longer side of a thumbnail, in pixels.
        private const int ThumbnailSize = 120;
        private const long JpegDefaultQuality = 75;

        private readonly List<WatermarkSpecification> m_watermarks = new List<WatermarkSpecification>();
        private readonly List<SearchHitMark> m_searchHits = new List<SearchHitMark>();

        public DocumentExporter()
        {
            ScaleFactor = 10000;
            ExcludedAnnotationTypes = new AnnotationType[0];
        }

        public bool IncludeAnnotations { get; set; }

        public bool BlackoutRedactions { get; set; }

        public DocumentPageFormat PageFormat { get; set; }

        /// <summary>
        /// Size of exported images in hundredths of a percent: 10000 is the page's own size.
        /// </summary>
        public int ScaleFactor { get; set; }

        /// <summary>
        /// Clockwise turn of exported images in hundredths of a degree, to the nearest quarter turn.
        /// </summary>
        public int RotationAngle { get; set; }

        /// <summary>
        /// 8 exports grey, 1 black and white; any other value keeps the colours.
        /// </summary>
        public int BitsPerPixel { get; set; }

        public IList<WatermarkSpecification> Watermarks
        {
            get { return m_watermarks; }
        }

        public AnnotationType[] ExcludedAnnotationTypes { get; set; }

        /// <summary>
        /// Marks the search hits on the pages they fall on, in the colour given.
        /// </summary>
        public void AddSearchHitHighlights(SearchHitHighlightReader highlights, LfColor color)
        {
            foreach (SearchHitHighlight hit in highlights)
            {
                m_searchHits.Add(new SearchHitMark
                {
                    PageNumber = hit.PageNumber,
                    Start = hit.TextOffset,
                    Length = hit.HitLength,
                    Color = PageMarks.ToColor(color)
                });
            }
        }

        #region Images

        public void ExportPage(DocumentInfo doc, int pageNumber, string fileName)
        {
            using (FileStream fs = File.Create(fileName))
            {
                ExportPage(doc, pageNumber, fs);
            }
        }

        public void ExportPage(DocumentInfo doc, int pageNumber, Stream stream)
        {
            using (Bitmap page = RenderImage(doc, pageNumber))
            {
                PageRenderer.Encode(page, PageFormat, BitsPerPixel, stream);
            }
        }

        public void ExportPages(DocumentInfo doc, PageSet pages, string fileName)
        {
            using (FileStream fs = File.Create(fileName))
            {
                ExportPages(doc, pages, fs);
            }
        }

        public void ExportPages(DocumentInfo doc, PageSet pages, Stream stream)
        {
            WriteTiff(doc, pages, stream, page => RenderImage(doc, page));
        }

        public void ExportThumbnail(DocumentInfo doc, int pageNumber, Stream stream)
        {
            using (Bitmap thumb = RenderThumbnail(doc, pageNumber))
            {
                PageRenderer.Encode(thumb, PageFormat, BitsPerPixel, stream);
            }
        }

        public void ExportThumbnails(DocumentInfo doc, PageSet pages, Stream stream)
        {
            WriteTiff(doc, pages, stream, page => RenderThumbnail(doc, page));
        }

        private Bitmap RenderImage(DocumentInfo doc, int pageNumber)
        {
            using (Bitmap full = RenderFull(doc, pageNumber, true))
            {
                return PageRenderer.ScaleAndRotate(full, ScaleFactor, RotationAngle);
            }
        }

        private Bitmap RenderThumbnail(DocumentInfo doc, int pageNumber)
        {
            using (Bitmap full = RenderFull(doc, pageNumber, true))
            using (Bitmap fitted = PageRenderer.Fit(full, ThumbnailSize))
            {
                return PageRenderer.ScaleAndRotate(fitted, 10000, RotationAngle);
            }
        }

        /// <summary>
        /// The page at its own size with redactions, watermarks and (when drawShapes is set) the
        /// annotation and search-hit shapes drawn on it.
        /// </summary>
        private Bitmap RenderFull(DocumentInfo doc, int pageNumber, bool drawShapes)
        {
            if (doc == null)
            {
                throw new ArgumentNullException("doc");
            }
            PageInfo page = doc.GetPageInfo(pageNumber);
            Bitmap bmp = PageRenderer.RenderBase(page);
            try
            {
                PageRenderer.DrawMarks(bmp, CollectMarks(page), drawShapes);
                PageRenderer.DrawWatermarks(bmp, m_watermarks);
                return bmp;
            }
            catch
            {
                bmp.Dispose();
                throw;
            }
        }

        private List<PageMark> CollectMarks(PageInfo page)
        {
            return PageMarks.Collect(page, IncludeAnnotations, BlackoutRedactions, ExcludedAnnotationTypes, m_searchHits);
        }

        private void WriteTiff(DocumentInfo doc, PageSet pages, Stream stream, Func<int, Bitmap> render)
        {
            if (doc == null)
            {
                throw new ArgumentNullException("doc");
            }
            List<LfiBitmapSource> sources = new List<LfiBitmapSource>();
            try
            {
                ForEachPage(pages, pageNumber =>
                {
                    using (Bitmap bmp = render(pageNumber))
                    using (MemoryStream png = new MemoryStream())
                    {
                        bmp.Save(png, System.Drawing.Imaging.ImageFormat.Png);
                        sources.Add(new LfiWriteableBitmap(png.ToArray()));
                    }
                });
                LfiBitmapEncoder encoder = new LfiBitmapEncoder(LfiContainerFormat.ContainerFormatTiff);
                encoder.Frames = sources.Select(s => new LfiBitmapFrame(s)).ToList();
                encoder.Save(stream);
            }
            finally
            {
                foreach (LfiBitmapSource s in sources)
                {
                    s.Dispose();
                }
            }
        }

        /// <summary>
        /// Calls export for each page of the set in order, raising PageExported after each; a
        /// handler that sets StopProcessing ends the export after that page.
        /// </summary>
        private void ForEachPage(PageSet pages, Action<int> export)
        {
            if (pages == null)
            {
                throw new ArgumentNullException("pages");
            }
            List<int> numbers = pages.GetPageNumbers().ToList();
            for (int i = 0; i < numbers.Count; i++)
            {
                export(numbers[i]);
                PageExportedEventHandler handler = PageExported;
                if (handler != null)
                {
                    PageExportedEventArgs e = new PageExportedEventArgs(i + 1, numbers.Count);
                    handler(this, e);
                    if (e.StopProcessing)
                    {
                        break;
                    }
                }
            }
        }

        #endregion

        #region PDF

        public void ExportPdf(DocumentInfo doc, PageSet pages, PdfExportOptions options, string fileName)
        {
            using (FileStream fs = File.Create(fileName))
            {
                ExportPdf(doc, pages, options, fs);
            }
        }

        /// <summary>
        /// Writes the pages as a PDF, one PDF page a document page at the page's own size. The page
        /// image (with redactions and watermarks) is stored as JPEG with DefaultQuality, else
        /// lossless. Annotation and search-hit shapes are drawn as vector graphics with
        /// AnnotationsAsVectorGraphics, else into the image; the text of notes, text boxes and
        /// comments becomes PDF notes.
        /// </summary>
        public void ExportPdf(DocumentInfo doc, PageSet pages, PdfExportOptions options, Stream stream)
        {
            if (doc == null)
            {
                throw new ArgumentNullException("doc");
            }
            bool vector = (options & PdfExportOptions.AnnotationsAsVectorGraphics) != 0;
            bool jpeg = (options & PdfExportOptions.DefaultQuality) != 0;

            using (PdfDocument pdf = new PdfDocument())
            {
                pdf.Info.Title = doc.Name;
                ForEachPage(pages, pageNumber => AddPdfPage(pdf, doc.GetPageInfo(pageNumber), vector, jpeg));
                pdf.Save(stream, false);
            }
        }

        private void AddPdfPage(PdfDocument pdf, PageInfo page, bool vector, bool jpeg)
        {
            List<PageMark> marks = CollectMarks(page);
            using (Bitmap bmp = PageRenderer.RenderBase(page))
            using (MemoryStream encoded = new MemoryStream())
            {
                PageRenderer.DrawMarks(bmp, marks, !vector);
                PageRenderer.DrawWatermarks(bmp, m_watermarks);
                if (jpeg)
                {
                    SaveJpeg(bmp, encoded);
                }
                else
                {
                    bmp.Save(encoded, System.Drawing.Imaging.ImageFormat.Png);
                }
                encoded.Position = 0;

                // Points per pixel in each direction.
                double sx = 72.0 / bmp.HorizontalResolution;
                double sy = 72.0 / bmp.VerticalResolution;

                PdfPage pdfPage = pdf.AddPage();
                pdfPage.Width = XUnit.FromPoint(bmp.Width * sx);
                pdfPage.Height = XUnit.FromPoint(bmp.Height * sy);
                int quarterTurns = ((int)Math.Round(RotationAngle / 9000.0) % 4 + 4) % 4;
                if (quarterTurns != 0)
                {
                    pdfPage.Rotate = quarterTurns * 90;
                }

                using (XGraphics gfx = XGraphics.FromPdfPage(pdfPage))
                using (XImage image = XImage.FromStream(encoded))
                {
                    gfx.DrawImage(image, 0, 0, pdfPage.Width.Point, pdfPage.Height.Point);
                    if (vector)
                    {
                        foreach (PageMark m in marks.Where(m => m.Kind != MarkKind.Blackout))
                        {
                            DrawVectorMark(gfx, m, sx, sy);
                        }
                    }
                }

                foreach (PageMark m in marks.Where(m => !string.IsNullOrEmpty(m.Text)))
                {
                    // PDF annotation rectangles count from the bottom of the page.
                    double left = m.Rect.Left * sx, top = m.Rect.Top * sy;
                    PdfTextAnnotation note = new PdfTextAnnotation();
                    note.Title = m.NoteTitle;
                    note.Contents = m.Text;
                    note.Icon = PdfTextAnnotationIcon.Note;
                    note.Rectangle = new PdfRectangle(new XRect(left, pdfPage.Height.Point - top - 18, 18, 18));
                    pdfPage.Annotations.Add(note);
                }
            }
        }

        private static void DrawVectorMark(XGraphics gfx, PageMark m, double sx, double sy)
        {
            XRect r = new XRect(m.Rect.Left * sx, m.Rect.Top * sy, m.Rect.Width * sx, m.Rect.Height * sy);
            XColor color = XColor.FromArgb(m.Color.R, m.Color.G, m.Color.B);
            double line = Math.Max(0.75, r.Height / 10);
            switch (m.Kind)
            {
                case MarkKind.Fill:
                    gfx.DrawRectangle(new XSolidBrush(XColor.FromArgb(96, m.Color.R, m.Color.G, m.Color.B)), r);
                    break;
                case MarkKind.Outline:
                    gfx.DrawRectangle(new XPen(color, line), r);
                    break;
                case MarkKind.Underline:
                    gfx.DrawLine(new XPen(color, line), r.Left, r.Bottom - line / 2, r.Right, r.Bottom - line / 2);
                    break;
                case MarkKind.Strikeout:
                    gfx.DrawLine(new XPen(color, line), r.Left, r.Top + r.Height / 2, r.Right, r.Top + r.Height / 2);
                    break;
                case MarkKind.Box:
                    gfx.DrawRectangle(new XPen(color, 1.5), XBrushes.White, r);
                    break;
                case MarkKind.Icon:
                    gfx.DrawRectangle(new XPen(XColors.Black, 0.75), new XSolidBrush(color), r);
                    break;
            }
        }

        private static void SaveJpeg(Bitmap bmp, Stream stream)
        {
            System.Drawing.Imaging.ImageCodecInfo codec = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
                .First(c => c.FormatID == System.Drawing.Imaging.ImageFormat.Jpeg.Guid);
            using (System.Drawing.Imaging.EncoderParameters parameters = new System.Drawing.Imaging.EncoderParameters(1))
            {
                parameters.Param[0] = new System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, JpegDefaultQuality);
                bmp.Save(stream, codec, parameters);
            }
        }

        #endregion
    }
}
