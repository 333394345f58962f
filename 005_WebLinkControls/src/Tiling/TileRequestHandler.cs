/*
 * Serves one square PNG tile cut from a rendered document page. ProcessRequestAsync awaits
 * ExtractImage, which reads tile position, scale, rotation and page from the request. It snaps the
 * scale to a cached bitmap scale with CalculateKeyScale and corrects for unequal horizontal and
 * vertical resolution with GetDpiRatioXY. It then crops the tile's area out of the cached page
 * bitmap and resizes it to tile size. WriteData sends the bytes as image/png, and any exception is
 * logged and answered with a 500 page listing each exception in the chain, HTML-encoded.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using System.Web.SessionState;
using Obnevio.DocumentServices;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess;
using Obnevio.WebAccess.MSAzureStorage;
using Obnevio.WebAccess.Presentation;
using Obnevio.WebAccess.WebStorage;
using WebLinkCommon;
using WLConfigUtility;

namespace WebLinkControls.Tiling
{
    /// <summary>
    /// IsReusable is true, so one instance and its m_strings field can serve several requests.
    /// </summary>
    internal class TileRequestHandler : HttpTaskAsyncHandler, IReadOnlySessionState, IRequiresSessionState
    {
        protected Internationalizer m_strings = new Internationalizer();

        #region Members

        protected const int CROPPADDING = 0;
        /// <summary>
        /// Tile edge in output pixels; the x and y request values count tiles of this size at the
        /// requested scale.
        /// </summary>
        protected const int TILEDIM = 256;


        #endregion

        #region Implement IHttpHandler

        public override bool IsReusable => true;

        private void WriteData(HttpContext context, byte[] data)
        {
            var resp = context.Response;

            if (!resp.IsClientConnected) { return; }

            resp.ContentType = "image/png";

            // Expires is in minutes, so browsers may reuse a tile for three minutes.
            resp.Expires = 3;
            resp.Buffer = true;
            // An empty array, as returned when there is no connection, produces an image/png
            // response with no body.
            if (data.Length > 0)
            {
                resp.BinaryWrite(data);
            }
        }

        
        public override async Task ProcessRequestAsync(HttpContext context)
        {
            byte[] data = null;
            try
            {
                data = await ExtractImage(context);
            }
            catch (Exception e)
            {
                m_strings.LoadStrings(context);

                var msgSB = new StringBuilder();

                // The message is built from localized format strings: the time, session id and raw
                // URL, then one message line and one stack line for each exception down the
                // InnerException chain.
                msgSB.AppendLine(string.Format(m_strings.GetString("TILE_DATA_SESSION_ERROR_FORMATTER"),
                    DateTime.Now, context.Session.SessionID,
                    context.Request.RawUrl));
                Exception exceptionCount = e;
                while (exceptionCount != null)
                {
                    msgSB.AppendLine(string.Format(m_strings.GetString("TILE_DATA_SESSION_ERROR_FORMATTER_TWO"), exceptionCount.Message));
                    msgSB.AppendLine(string.Format(m_strings.GetString("TILE_DATA_SESSION_ERROR_FORMATTER_THREE"), exceptionCount.StackTrace));
                    exceptionCount = exceptionCount.InnerException;
                }
                Logger.WriteLogEntry(e, WLLogLevel.Error);
                // Nothing is written if the client has already disconnected; the error is still
                // logged above.
                if (!context.Response.IsClientConnected) { return; }
                context.Response.StatusCode = 500;
                context.Response.ContentType = "text/html";
                context.Response.Expires = 0;
                context.Response.Buffer = false;
                // Encoding is needed because the content type is text/html and the message carries
                // request text.
                context.Response.Write(context.Server.HtmlEncode(msgSB.ToString()));
                if (context.Response.IsClientConnected)
                {
                    context.Response.End();
                }
                return;
            }
            WriteData(context, data);
        }

        private async Task<byte[]> ExtractImage(HttpContext context)
        {
            try
            {
                var req = context.Request;

                // HttpRequest's indexer looks in the query string, form, cookies and server
                // variables; a missing or non-numeric x, y, scale or ro makes int.Parse throw,
                // whereas a missing docId or pageNum becomes 0 through Convert.ToInt32.
                var left = int.Parse(req["x"]);
                var top = int.Parse(req["y"]);
                var repo = req["repo"];
                var pageID = req["pageID"];
                var scale = int.Parse(req["scale"]);
                var rotate = int.Parse(req["ro"]);
                var docId = Convert.ToInt32(req["docId"]);
                var pageNum = Convert.ToInt32(req["pageNum"]);
                var search = req["search"];

                int showAnnotations = 1;
                // TryParse leaves 0 on failure, but show then stays true, so annotations are shown
                // unless showAnn parses to 0 or less.
                bool showAnnotationsSet = int.TryParse(req["showAnn"], out showAnnotations);

                bool show = true;
                if (showAnnotationsSet)
                {
                    show = showAnnotations > 0;
                }

                var conn = WLConnectionManager.GetConnectionHelper(context.Session, context.Request, true);
                if (conn != null)
                {
                    byte[] imageBytes;

                    var pageInfoCache = conn.PageCache.GetPages(conn, docId, OpenOption.UseCached);
                    var pageInfo = pageInfoCache.GetPage(pageNum);
                    var imageWidth = pageInfo.ImageWidth;
                    var imageHeight = pageInfo.ImageHeight;
                    var depth = pageInfo.LFPageInfo.ImageDepth;
                    var xres = pageInfo.LFPageInfo.ImageXResolution;
                    var yres = pageInfo.LFPageInfo.ImageYResolution;

                    // Example: xres 200, yres 100 and rotation 0 give ratio 2 and largerRatio 2;
                    // rotation 90 gives ratio 0.5, and largerRatio is still 2.
                    var ratio = GetDpiRatioXY(xres, yres, rotate);
                    var largerRatio = ratio >= 1.0 ? ratio : 1 / ratio;

                    // The requested scale is enlarged by largerRatio before snapping: scale 1000
                    // with ratio 1 snaps to 1200, and with ratio 2 asks for 2000 and snaps to
                    // 2100.
                    var scale3 = CalculateKeyScale((int)Math.Ceiling(scale * largerRatio));
                    var floatScale = scale3 * 1.0 / scale;
                    // floatTile is how many cached-bitmap pixels one tile spans: at scale 1000 and
                    // key scale 1200, floatScale is 1.2 and floatTile 307.2.
                    var floatTile = TILEDIM * floatScale;

                    // Continuing that example, tile x 2, y 1 crops at (614, 307) with width and
                    // height 307, since Convert.ToInt32 rounds each product to the nearest
                    // integer.
                    var cropRect = new Rectangle(
                            Convert.ToInt32(left * floatTile),
                        Convert.ToInt32(top * floatTile),
                        Convert.ToInt32(floatTile),
                        Convert.ToInt32(floatTile));

                    // The cached bitmap is requested at the snapped key scale, not the requested
                    // one, so requests whose scales snap alike use the same cache entry.
                    var path = await conn.BitmapCache.GetBitmapCacheEntryPath(context, repo, pageID, rotate, scale3, docId, pageNum, search, show, DocumentPageFormat.Fit_Bitmap);

                    using (BitmapProcessor processor = new BitmapProcessor())
                    {
                        var width = TILEDIM;
                        var height = TILEDIM;

                        bool shouldCrop = false;

                        processor.SetCropPadding(CROPPADDING);

                        var loaded = processor.LoadBitmapRectFromPath(conn.BitmapCache, path, ref cropRect, ref shouldCrop);
                        // When the region cannot be loaded, the fixed EmptyImage bytes are
                        // returned instead of an error.
                        if (!loaded) { return EmptyImage; }

                        // When shouldCrop comes back true, the output shrinks in proportion to the
                        // adjusted cropRect: a 150-pixel-wide rectangle at floatScale 1.2 gives a
                        // tile 125 wide.
                        if (shouldCrop)
                        {
                            //keep track of actual cropped dimensions
                            height = Convert.ToInt32(cropRect.Height / floatScale);
                            width = Convert.ToInt32(cropRect.Width / floatScale);
                        }
                        if (ratio != 1)
                        {
                            // One axis is stretched by largerRatio: ratio 2 turns a 256 height
                            // into 512, and ratio 0.5 turns a 256 width into 512.
                            if (ratio > 1)
                            {
                                height = (int)Math.Floor(height * largerRatio);
                            }
                            else
                            {
                                width = (int)Math.Floor(width * largerRatio);
                            }
                        }

                        // checking if full image is smaller than 10000
                        // is critical to ensuring proper bitmap cropping
                        // skips this step if we are holding full 10000 image
                        processor.Resize(width, height, scale < 10000);
                        imageBytes = processor.GetData();
                    }
                    return imageBytes;
                }
                return new byte[0];
            }
            catch (Exception e)
            {
                // Logged here and rethrown, so ProcessRequestAsync logs the same exception a
                // second time while building the 500 response.
                Logger.WriteLogEntry(e, WLLogLevel.Error);
                throw;
            }
        }

        /// <summary>
        /// Snaps a scale to a cache key: values are clamped to 200 through 10000, 2500, 5000 and
        /// 7500 pass through, and anything else rounds up to the next multiple of 300, capped at
        /// 10000.
        /// </summary>
        internal static int CalculateKeyScale(int scale)
        {
            if (scale >= 10000) return 10000;
            if (scale <= 200) return 200;
            switch (scale)
            {
                case 2500:
                case 5000:
                case 7500:
                    return scale;
                default:
                    // Examples: 300 gives 300, 301 gives 600, 1000 gives 1200, and 9950 would give
                    // 10200, which is capped to 10000.
                    return Math.Min(((scale - 1) / 300 + 1) * 300, 10000);
            }
        }

        /// <summary>
        /// Returns horizontal over vertical resolution, or 1 when either is zero.
        /// </summary>
        public static float GetDpiRatioXY(int xResolution, int yResolution, int requestedRotation)
        {
            var ratio = 1.0f;
            try
            {
                if (xResolution != 0 && yResolution != 0)
                {
                    ratio = ((float)xResolution / (float)yResolution);
                    //if we are rotating then we need to invert the ratio
                    var rot = requestedRotation;
                    // Rotations that are not a multiple of 180, such as 90, 270 or -90, swap the
                    // axes, so the ratio is inverted.
                    if ((rot % 180) != 0)
                    {
                        ratio = 1.0f / ratio;
                    }
                }
            }
            catch (Exception) { }
            return ratio;
        }

        #endregion

        #region Empty Png
        
        /// <summary>
        /// Returned by ExtractImage when the bitmap region fails to load.
        /// </summary>
        static readonly byte[] EmptyImage = Convert.FromBase64String(
"iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAAMSURBVBhXY/j//z8ABf4C/qc1gYQAAAAASUVORK5CYII="
            );

        #endregion
    }
}
