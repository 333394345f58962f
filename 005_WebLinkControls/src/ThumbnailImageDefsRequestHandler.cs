using System;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.SessionState;
using System.Drawing;
using System.IO;
using System.Drawing.Imaging;

namespace WebLinkControls
{
    /// <summary>
    /// This HTTP handler is used to return thumbnail image definitions to the MVC thumb control.
    /// </summary>
    class ThumbnailImageDefsRequestHandler : AsyncBase, IRequiresSessionState, IReadOnlySessionState
    {

        /// <summary>
        /// The placeholder is 87 x 112 pixels. The text box leaves a 5-pixel margin on each side:
        /// 87 - 10 = 77 and 112 - 10 = 102.
        /// </summary>
        private const int IMAGE_WIDTH = 87;
        private const int IMAGE_HEIGHT = 112;

        /// <summary>
        /// Writes the passed image data back to the client.
        /// </summary>
        /// <param name="context">[in] HttpContext to write to.</param>
        /// <param name="data">[in] Image definition data to write to client.</param>
        public void WriteData(HttpContext context, byte[] data)
        {
            HttpResponse response = context.Response;

            // Nothing is written once the client has gone.
            if (!response.IsClientConnected)
                return;

            response.ContentType = "image/png";

            // A placeholder for a given text never changes, so it may be cached for a year.
            // Expires is in minutes: 365 * 1440 = 525600.
            response.Expires = (Int32)TimeSpan.FromDays(365).TotalMinutes;

            response.Buffer = false;
            if (data.Length > 0 && response.IsClientConnected)
                response.BinaryWrite(data);
            if (response.IsClientConnected)
            {
                response.Expires = (Int32)TimeSpan.FromDays(365).TotalMinutes;
                // End stops all further processing of the request once the bytes are sent.
                response.End();
            }
        }

        /// <summary>
        /// Sends back an image showing a loading or an error message, chosen by the "t" parameter.
        /// If the image cannot be created, no image data is sent.
        /// </summary>
        /// <param name="context">[in] The HttpContext to extract the image definition from.</param>
        public override void ProcessRequest(HttpContext context)
        {
            base.ProcessRequest(context);
            
            byte[] res;
            try
            {
                res = ExtractImage(context);
            }
            catch(Exception)
            {
                // Any failure yields an empty body, which WriteData skips, so the client gets
                // headers only.
                res = new byte[0];
            }
            WriteData(context, res);
        }

        /// <summary>
        /// Extracts the image.
        /// </summary>
        /// <param name="context">[in] HttpContext for the request.</param>
        /// <returns></returns>
        private byte[] ExtractImage(HttpContext context)
        {
            HttpRequest request = context.Request;
            String type = request.QueryString["t"];
            // Only t=l, in either case, gives the loading text. Any other value, including a
            // missing t, gives the error text.
            string errorString = String.Equals(type, "L", StringComparison.InvariantCultureIgnoreCase) ? m_strings.GetString("STR_LOADING") : m_strings.GetString("STR_ERR_LOADING_THUMBNAIL");
            return GetErrorImageFromText(errorString);
        }

        /// <summary>
        /// Gets an error image from text.
        /// </summary>
        /// <param name="textToWrite">[in] The text to write.</param>
        /// <returns></returns>
        public static byte[] GetErrorImageFromText(String textToWrite)
        {
            byte[] imageData;
            Color forecolorDolumn = Color.Black;
            SolidBrush forecolorBrush = new SolidBrush(forecolorDolumn);
            Bitmap bm = new Bitmap(IMAGE_WIDTH, IMAGE_HEIGHT);

                Graphics gr = Graphics.FromImage(bm);
                Font drawFont = new Font("Arial", 10, FontStyle.Regular);
                gr.Clear(Color.White);

                gr.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SystemDefault;
                gr.DrawString(textToWrite, drawFont, forecolorBrush, new RectangleF(5, 5, 77, 102));
                MemoryStream stream = new MemoryStream();
                using (stream)
                {
                    using (bm)
                    {
                        bm.Save(stream, ImageFormat.Png);
                        // ToArray copies the bytes, so they stay valid after the stream and bitmap
                        // are disposed.
                        imageData = stream.ToArray();
                    }
                }
                forecolorBrush.Dispose();
                drawFont.Dispose();
                gr.Dispose();
                return imageData;
        }
    }
}
