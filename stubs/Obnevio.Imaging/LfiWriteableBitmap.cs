// Stand-in for the imaging SDK's LfiWriteableBitmap: decodes an image (first frame) with System.Drawing.
using System;
using System.Drawing;
using System.IO;

namespace Obnevio.Imaging
{
    /// <summary>
    /// A bitmap decoded from encoded image data (TIFF, JPEG, PNG, GIF, BMP); of a multi-page
    /// image the first page.
    /// </summary>
    public class LfiWriteableBitmap : LfiBitmapSource
    {
        public LfiWriteableBitmap(Stream stream)
            : base(Decode(stream))
        {
        }

        public LfiWriteableBitmap(byte[] data)
            : base(Decode(new MemoryStream(data ?? throw new ArgumentNullException("data"), false)))
        {
        }

        private static Bitmap Decode(Stream stream)
        {
            if (stream == null)
            {
                throw new ArgumentNullException("stream");
            }
            // The decoded image keeps reading from its stream; a copy owns its pixels.
            using (Image image = Image.FromStream(stream))
            {
                Bitmap copy = new Bitmap(image.Width, image.Height);
                copy.SetResolution(image.HorizontalResolution, image.VerticalResolution);
                using (Graphics g = Graphics.FromImage(copy))
                {
                    g.DrawImage(image, 0, 0, image.Width, image.Height);
                }
                return copy;
            }
        }
    }
}
