using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;

namespace Obnevio.WebAccess.Presentation
{
    /// <summary>
    /// Cuts a tile out of a page bitmap file and scales it. The crop is read with a margin of
    /// padding pixels around it (where the bitmap has them), so scaling draws the tile's edges
    /// from their real neighbours instead of smearing them; the margin is cut off afterwards.
    /// </summary>
    public sealed class BitmapProcessor : IDisposable
    {
        private int m_padding = 0;
        private Bitmap m_region;          // the crop plus its margin
        private Rectangle m_crop;         // the crop within m_region
        private Bitmap m_result;

        public void SetCropPadding(int padding)
        {
            m_padding = Math.Max(0, padding);
        }

        /// <summary>
        /// Reads cropRect of the bitmap at path. False when cropRect lies outside the bitmap.
        /// A crop reaching past the right or bottom edge is cut to the bitmap: cropRect is then
        /// the part read and shouldCrop is set. The file is read under the lock of cache, the
        /// cache that owns it, so the file is not removed while it is read.
        /// </summary>
        public bool LoadBitmapRectFromPath(object cache, string path, ref Rectangle cropRect, ref bool shouldCrop)
        {
            ReleaseImages();
            object fileLock = cache ?? new object();
            lock (fileLock)
            {
                using (FileStream stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
                using (Bitmap page = new Bitmap(stream))
                {
                    Rectangle bounds = new Rectangle(0, 0, page.Width, page.Height);
                    Rectangle inside = Rectangle.Intersect(bounds, cropRect);
                    if (inside.Width <= 0 || inside.Height <= 0)
                    {
                        return false;
                    }
                    if (inside != cropRect)
                    {
                        shouldCrop = true;
                        cropRect = inside;
                    }

                    Rectangle padded = Rectangle.Inflate(inside, m_padding, m_padding);
                    padded.Intersect(bounds);
                    m_region = page.Clone(padded, PixelFormat.Format32bppArgb);
                    m_crop = new Rectangle(inside.X - padded.X, inside.Y - padded.Y, inside.Width, inside.Height);
                }
            }
            return true;
        }

        /// <summary>
        /// Scales the crop to width x height; with usePadding the margin read around it is used
        /// for the edges, else the crop alone is scaled.
        /// </summary>
        public void Resize(int width, int height, bool usePadding)
        {
            if (m_region == null)
            {
                throw new InvalidOperationException("No bitmap is loaded.");
            }
            Bitmap result = new Bitmap(Math.Max(1, width), Math.Max(1, height), PixelFormat.Format32bppArgb);
            using (Graphics graphics = Graphics.FromImage(result))
            {
                graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
                graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;
                graphics.CompositingMode = CompositingMode.SourceCopy;
                if (usePadding)
                {
                    // The whole region is drawn at the crop's scale, placed so the crop fills the
                    // result; the margin falls outside it.
                    float scaleX = (float)width / m_crop.Width;
                    float scaleY = (float)height / m_crop.Height;
                    RectangleF target = new RectangleF(-m_crop.X * scaleX, -m_crop.Y * scaleY, m_region.Width * scaleX, m_region.Height * scaleY);
                    graphics.DrawImage(m_region, target, new RectangleF(0, 0, m_region.Width, m_region.Height), GraphicsUnit.Pixel);
                }
                else
                {
                    using (ImageAttributes attributes = new ImageAttributes())
                    {
                        // Tiles the edge pixels outward, so the border is not blended with transparency.
                        attributes.SetWrapMode(WrapMode.TileFlipXY);
                        graphics.DrawImage(m_region, new Rectangle(0, 0, width, height), m_crop.X, m_crop.Y, m_crop.Width, m_crop.Height, GraphicsUnit.Pixel, attributes);
                    }
                }
            }
            if (m_result != null)
            {
                m_result.Dispose();
            }
            m_result = result;
        }

        /// <summary>
        /// The scaled tile (the crop itself when Resize was not called) as PNG.
        /// </summary>
        public byte[] GetData()
        {
            Bitmap image = m_result;
            bool own = false;
            if (image == null)
            {
                if (m_region == null)
                {
                    throw new InvalidOperationException("No bitmap is loaded.");
                }
                image = m_region.Clone(m_crop, PixelFormat.Format32bppArgb);
                own = true;
            }
            try
            {
                using (MemoryStream stream = new MemoryStream())
                {
                    image.Save(stream, ImageFormat.Png);
                    return stream.ToArray();
                }
            }
            finally
            {
                if (own)
                {
                    image.Dispose();
                }
            }
        }

        private void ReleaseImages()
        {
            if (m_region != null)
            {
                m_region.Dispose();
                m_region = null;
            }
            if (m_result != null)
            {
                m_result.Dispose();
                m_result = null;
            }
        }

        public void Dispose()
        {
            ReleaseImages();
        }
    }
}
