// Stand-in for the imaging SDK's LfiResizedBitmap: a bitmap scaled to a given size with System.Drawing.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Obnevio.Imaging
{
    [Flags]
    public enum LfiResizeOptions
    {
        /// <summary>Faster, lower-quality interpolation.</summary>
        UseHighSpeedResizingAlgorithm = 1
    }

    /// <summary>
    /// A copy of a bitmap scaled to width x height pixels.
    /// </summary>
    public class LfiResizedBitmap : LfiBitmapSource
    {
        public LfiResizedBitmap(LfiBitmapSource source, int width, int height, LfiResizeOptions options)
            : base(Resize(source, width, height, options))
        {
        }

        private static Bitmap Resize(LfiBitmapSource source, int width, int height, LfiResizeOptions options)
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }
            Bitmap src = source.Bitmap;
            Bitmap resized = new Bitmap(width, height);
            // Keeps the physical size: the resolution changes with the pixel count.
            resized.SetResolution(src.HorizontalResolution * width / src.Width, src.VerticalResolution * height / src.Height);
            using (Graphics g = Graphics.FromImage(resized))
            {
                g.InterpolationMode = (options & LfiResizeOptions.UseHighSpeedResizingAlgorithm) != 0
                    ? InterpolationMode.Bilinear
                    : InterpolationMode.HighQualityBicubic;
                g.PixelOffsetMode = PixelOffsetMode.Half;
                g.DrawImage(src, new Rectangle(0, 0, width, height));
            }
            return resized;
        }
    }
}
