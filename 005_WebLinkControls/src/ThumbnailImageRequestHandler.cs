/*
 * Serves one document page as a thumbnail image over HTTP, using the dId and pageNum request
 * values and an optional ro rotation. ProcessRequest calls ExtractImage, which checks volume read
 * rights, then picks a path. A page without an image gets text drawn on a blank bitmap; otherwise
 * the exporter's thumbnail export is tried first, then GenerateOwnThumbnail, and finally a text
 * message. All output is built into one byte array before WriteData sends it, so a failure
 * replaces the image instead of leaving half an image in the response.
 */
using System;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Text;
using System.Web;
using System.Web.SessionState;
using Obnevio.RepositoryAccess;
using Obnevio.DocumentServices;
using Obnevio.Imaging;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Imaging;

namespace WebLinkControls
{
    class ThumbnailImageRequestHandler : AsyncBase, IReadOnlySessionState
    {
        /// <summary>
        /// Longest run of page text drawn on a text thumbnail; longer text is cut to this many
        /// characters and gets "..." appended.
        /// </summary>
        private const int THUMB_CHARS = 150;
        /// <summary>
        /// Size of the text thumbnail bitmap; the text box drawn in RenderTextThumbnail leaves a
        /// 5-pixel margin on every side (5 + 77 + 5 = 87, 5 + 102 + 5 = 112).
        /// </summary>
        private const int THUMB_WIDTH = 87;
        private const int THUMB_HEIGHT = 112;

        /// <summary>
        /// Target pixel length of the longer side when GenerateOwnThumbnail computes the export
        /// zoom.
        /// </summary>
        private const int IMGTHUMB_SIZE = 120;

        /// <summary>
        /// Writes the given byte data to the response stream.
        /// </summary>
        /// <param name="context"></param>
        /// <param name="data"></param>
        private void WriteData(HttpContext context, byte[] data)
        {
            HttpResponse response = context.Response;
            // If the client has gone, nothing is written and the response is not ended.
            if (!response.IsClientConnected)
            {
                return;
            }
            
            response.ContentType = "image/png";
            response.Expires = 0;
            // Unbuffered, so the single BinaryWrite goes straight to the client.
            response.Buffer = false;

            //We wrote the data to a byte array, and only after we are done extracting is when we write to the
            //response stream.  If we failed, we write the error thumbnail, transparent thumbnail or something
            //so that we don't have partial responses in the output stream which causes crashes
            if (data.Length > 0
                && response.IsClientConnected)
            {
                // An empty array from the generic error path sends headers with no body.
                response.BinaryWrite(data);
            }
            
            if (response.IsClientConnected)
            {
                response.Expires = 0;
                // Ends the response right after the image so nothing else is appended to it.
                response.End();
            }
        }

        public override void ProcessRequest(HttpContext context)
        {
            base.ProcessRequest(context);
            byte[] imageBuffer = null;
            try
            {
                // ExtractImage handles export failures itself by returning text thumbnails.
                // Exceptions that reach here come from request parsing, the permission check, the
                // entry and page lookups, or the rotation check.
                imageBuffer = ExtractImage(context);
            }
            catch (ObnevioRepositoryException obnevioException)
            {
                //return a thumbnail with the error code in it.
                imageBuffer = GetErrorThumbByErrorCode(obnevioException.ErrorCode);
            }
            catch (Exception ex)
            {
                // Builds a report with the time, session id and URL, then the message and stack
                // trace of each exception down the inner-exception chain.
                StringBuilder sb = new StringBuilder();
                sb.AppendLine(String.Format(m_strings.GetString("TILE_DATA_SESSION_ERROR_FORMATTER"), DateTime.Now, context.Session.SessionID, context.Request.RawUrl));
                Exception curEx = ex;
                while (curEx != null)
                {
                    sb.AppendLine(String.Format(m_strings.GetString("TILE_DATA_SESSION_ERROR_FORMATTER_TWO"), curEx.Message));
                    sb.AppendLine(String.Format(m_strings.GetString("TILE_DATA_SESSION_ERROR_FORMATTER_THREE"), curEx.StackTrace));
                    curEx = curEx.InnerException;
                }
                
                // An empty buffer makes WriteData end the response without a body.
                imageBuffer = new byte[0];
            }

            WriteData(context, imageBuffer);
        }
        /// <summary>
        /// Should never return null.
        /// </summary>
        /// <param name="context"></param>
        /// <returns></returns>
        private byte[] ExtractImage(HttpContext context)
        {
            HttpRequest request = context.Request;

            // A missing parameter converts to 0. A non-numeric one throws FormatException, which
            // ProcessRequest turns into an empty response.
            int doc_id = Convert.ToInt32(request["dId"]);
            int page = Convert.ToInt32(request["pageNum"]);

            WLConnection conn = WLConnectionManager.GetConnectionHelper(context.Session, context.Request, true);
            EntryInfo entry = conn.OpenEntries.GetEntry(doc_id, OpenOption.UseCached, ShortcutOption.FollowShortcut);
            // If the entry is not a DocumentInfo, the cast yields null and reading VolumeName
            // inside CheckPermissions throws.
            CheckPermissions(entry as DocumentInfo, conn);
            WebLinkCommon.DocumentPageCache cachedPages = conn.PageCache.GetPages(conn, doc_id, OpenOption.UseCached);
            PageInfo pi = cachedPages.GetPage(page).LFPageInfo;

            // Pages without an image get a text thumbnail. The page's own text is drawn in black
            // when it has any; otherwise the "no page" message is drawn in maroon.
            if (!pi.HasImage)
            {
                string thumbText = String.Format(m_strings.GetString("THERE_IS_NO_PAGE_FORMATTER"), page);
                Color thumbTextColor = Color.Maroon;

                if (pi.TextDataSize > 0)
                {
                    using (System.IO.StreamReader reader = pi.ReadTextPagePart())
                    {
                        thumbText = reader.ReadToEnd();
                    }
                    // Example: 400 characters of text become the first 150 characters plus "...",
                    // 153 characters in all.
                    if (thumbText.Length > THUMB_CHARS)
                    {
                        thumbText = thumbText.Substring(0, THUMB_CHARS) + "...";
                    }
                    thumbTextColor = Color.Black;
                }
                return RenderTextThumbnail(thumbText, thumbTextColor);
            }

            SmartDocumentExporter thumbExporter = new SmartDocumentExporter(conn, m_strings);
            thumbExporter.SetSourceDocument(entry as DocumentInfo);
            thumbExporter.SetExportPage(pi.PageNumber);
            // The exporter takes angles in hundredths of a degree, so 90 becomes 9000.
            thumbExporter.RotationAngle = pi.ImageRotationAngle * 100; //Convert to black box angle.

            //See if rotate is on
            if (!string.IsNullOrEmpty(request.QueryString["ro"]))
            {
                int rAngle = 0;

                if (int.TryParse(request.QueryString["ro"], out rAngle))
                {
                    // A negative angle is shifted by 360 only once. So -90 becomes 270, while -450
                    // becomes -90 and reaches the default case.
                    if (rAngle < 0)
                        rAngle = rAngle + 360;

                    switch (rAngle)
                    {
                        case 0:
                        case 90:
                        case 180:
                        case 270:
                            //Do Nothing
                            break;

                        default:
                        {
                            // This throw sits outside the export try block, so it reaches
                            // ProcessRequest and produces an empty response.
                            throw new Exception("Rotation not supported");
                        }
                    }

                    // A valid ro value replaces the rotation stored on the page.
                    thumbExporter.RotationAngle = rAngle * 100; //Convert to black box angle.
                }
            }

            thumbExporter.PageFormat = DocumentPageFormat.DocPageFormatJpegGray;
            thumbExporter.IncludeAnnotations = false;
            thumbExporter.BlackoutRedactions = false;
            try
            {
                // Any failure of the built-in thumbnail export falls through to
                // GenerateOwnThumbnail.
                return (byte[])thumbExporter.ExportThumbnails();
            }
            catch (Exception)
            {
                try
                {
                    return GenerateOwnThumbnail(thumbExporter, pi);
                }
                catch (Exception ex)
                {
                    string thumbText = "";

                    // This one repository error code gets the localized "couldn't find text or
                    // image" message; any other error shows its raw exception message.
                    if(ex is ObnevioRepositoryException
                        && (ex as ObnevioRepositoryException).ErrorCode == -2147418113)// E_NOTIMPL.
                        thumbText = String.Format(m_strings.GetString("COULDNT_FIND_TEXT_OR_IMAGE_FORMATTER"), page);
                    else
                        thumbText = String.Format("Page {0} Error: {1}", page, ex.Message);

                    return RenderTextThumbnail(thumbText, Color.Maroon);
                }
            }
        }

        private byte[] GenerateOwnThumbnail(SmartDocumentExporter smartDocExporter, PageInfo page)
        {
            // When the page is rotated by 90 degrees either way, width and height come from
            // ImageWidth and ImageHeight. Otherwise the two are taken the other way round, and the
            // resolutions follow the same choice.
            bool bRotated = page.ImageRotation == PageRotation.Deg90Clockwise
                || page.ImageRotation == PageRotation.Deg90CounterClockwise;

            int width = bRotated ? page.ImageWidth : page.ImageHeight;
            int height = bRotated ? page.ImageHeight : page.ImageWidth;

            int xResolution = bRotated ? page.ImageYResolution : page.ImageXResolution;
            int yResolution = bRotated ? page.ImageXResolution : page.ImageYResolution;

            float scaleFactorX = 1.0f;
            float scaleFactorY = 1.0f;

            byte[] returnVal;

            // All four values must be nonzero because they are used as divisors below.
            if (width != 0
                && height != 0
                && xResolution != 0
                && yResolution != 0)
            {
                // Example: with xResolution 200 and yResolution 400, a height of 1000 becomes
                // 2000, scaleFactorX becomes 0.5 and scaleFactorY becomes 2.
                if (xResolution < yResolution)
                {
                    height = height * yResolution / xResolution;

                    scaleFactorX = (float)xResolution / (float)yResolution;
                    scaleFactorY = (float)yResolution / (float)xResolution;
                }
                else
                {
                    width = width * xResolution / yResolution;

                    scaleFactorX = (float)xResolution / (float)yResolution;
                    scaleFactorY = (float)xResolution / (float)yResolution;
                }

                double m_percentZoom = 0.0;

                if (width > height)
                {
                    // The zoom is 120 divided by the longer side. A width of 1000 gives 0.12,
                    // stored below as ScaleFactor 1200, which is the percentage times 100.
                    m_percentZoom = (double)IMGTHUMB_SIZE / (double)width;
                }
                else
                {
                    m_percentZoom = (double)IMGTHUMB_SIZE / (double)height;
                }

                smartDocExporter.ScaleFactor = Convert.ToInt32(m_percentZoom * 100 * 100);
            }
            else
            {
                smartDocExporter.ScaleFactor = 600;

                double m_percentZoom = 0.0;

                int xBackupResolution = page.ImageXResolution;
                int yBackupResolution = page.ImageYResolution;
                int w = page.ImageWidth;
                int h = page.ImageHeight;

                // If any of these is zero, the zoom stays 0.0 and the ScaleFactor set after this
                // block becomes 0.
                if (xBackupResolution != 0
                    && yBackupResolution != 0
                    && w != 0
                    && h != 0)
                {
                    if (xBackupResolution < yBackupResolution)
                    {
                        w = w * yBackupResolution / xBackupResolution;

                        scaleFactorX = (float)xBackupResolution / (float)yBackupResolution;
                        scaleFactorY = (float)yBackupResolution / (float)xBackupResolution;
                    }
                    else
                    {
                        h = h * xBackupResolution / yBackupResolution;

                        scaleFactorX = (float)xBackupResolution / (float)yBackupResolution;
                        scaleFactorY = (float)xBackupResolution / (float)yBackupResolution;
                    }

                    if (h > w)
                    {
                        m_percentZoom = (double)IMGTHUMB_SIZE / (double)h;
                    }
                    else
                    {
                        m_percentZoom = (double)IMGTHUMB_SIZE / (double)w;
                    }
                }

                smartDocExporter.ScaleFactor = Convert.ToInt32(m_percentZoom * 100 * 100);
            }

            // Multiplies by scaleFactorY, rounds up and caps at 10000, which is 100%. Example:
            // 1200 × 2 = 2400.
            smartDocExporter.ScaleFactor = (int)Math.Min(10000, Math.Ceiling(smartDocExporter.ScaleFactor * scaleFactorY));
            smartDocExporter.Thumbnail = false;

            returnVal = (byte[])smartDocExporter.Export();

            using (LfiBitmapSource thumbBMP = new LfiWriteableBitmap(returnVal))
            {


                // Shrinks the exported bitmap along one axis by scaleFactorY. The width is divided
                // when scaleFactorX > 1, otherwise the height. Example: with resolutions 400 and
                // 200 both factors are 2, so a 480-pixel width becomes 240.
                int resizedWidth = (scaleFactorX > 1) ? (int)Math.Floor(thumbBMP.PixelWidth / scaleFactorY) : thumbBMP.PixelWidth;
                int resizedHeight = (scaleFactorX > 1) ? (int)thumbBMP.PixelHeight : (int)Math.Floor(thumbBMP.PixelHeight / scaleFactorY);

                using (LfiBitmapSource thumbBMPResized = new LfiResizedBitmap(thumbBMP, resizedWidth, resizedHeight, LfiResizeOptions.UseHighSpeedResizingAlgorithm))
                {
                    LfiBitmapFrame frame = new LfiBitmapFrame(thumbBMPResized as LfiBitmapSource);
                    // The resized bitmap is first encoded as TIFF in memory, then reloaded with
                    // System.Drawing so it can be re-encoded as PNG, the content type WriteData
                    // declares.
                    LfiBitmapEncoder encoder = new LfiBitmapEncoder(LfiContainerFormat.ContainerFormatTiff);
                    encoder.Frames = new List<Obnevio.Imaging.LfiBitmapFrame>() { frame };

                    using (System.IO.MemoryStream stream = new System.IO.MemoryStream())
                    {
                        encoder.Save(stream);
                        returnVal = stream.GetBuffer();
                        // The stream must be rewound so Bitmap reads the TIFF from its start.
                        stream.Position = 0;
                        using (Bitmap tiffBitmap = new Bitmap(stream))
                        using (MemoryStream pngStream = new MemoryStream())
                        {
                            tiffBitmap.Save(pngStream, ImageFormat.Png);
                            // ToArray returns only the written PNG bytes; this replaces the
                            // GetBuffer array taken just above.
                            returnVal = pngStream.ToArray();
                        }
                        return returnVal;
                    }
                }
            }
        }

        /// <summary>
        /// Renders the given text onto a blank thumbnail and returns it as PNG data.
        /// </summary>
        /// <param name="textToWrite">Text to draw.</param>
        /// <param name="brushColor">Color of the text.</param>
        private byte[] RenderTextThumbnail(string textToWrite, Color brushColor)
        {
            using (Bitmap bm = new Bitmap(THUMB_WIDTH, THUMB_HEIGHT))
            using (Graphics graphics = Graphics.FromImage(bm))
            using (Font arial = new Font("Arial", 7, FontStyle.Regular))
            using (SolidBrush brush = new SolidBrush(brushColor))
            {
                graphics.Clear(Color.White);
                graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SystemDefault;
                // DrawString wraps the text within the inner rectangle.
                graphics.DrawString(textToWrite,
                                    arial,
                                    brush,
                                    new RectangleF(5, 5, 77, 102));

                // Write out PNG
                MemoryStream ms = new MemoryStream();
                using (ms)
                {
                    bm.Save(ms, ImageFormat.Png);
                    return ms.ToArray();
                }
            }
        }

        private void CheckPermissions(DocumentInfo doc, WLConnection conn)
        {
            // Without read rights on the document's volume, repository error 9013 is thrown;
            // ProcessRequest turns it into an error image that shows that code.
            VolumeRights rights = Volume.GetEffectiveRights(doc.VolumeName, conn.Session);
            bool canRead = rights.HasFlag(VolumeRights.PrivilegeRead);
            if (!canRead)
            {
                throw new ObnevioRepositoryException(9013);
            }
        }

        private byte[] GetErrorThumbByErrorCode(int errorCode)
        {
            string errText = String.Format(m_strings.GetString("STR_ERR_LOADING_THUMBNAIL_WITH_CODE_FORMATTER"), errorCode);
            // The error image is built by ThumbnailImageDefsRequestHandler from the localized
            // message containing the code.
            return ThumbnailImageDefsRequestHandler.GetErrorImageFromText(errText);
        }
    }
}
