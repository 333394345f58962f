// Stand-in for the imaging SDK's LfiBitmapSource: a decoded bitmap held in a System.Drawing.Bitmap.
using System;
using System.Drawing;

namespace Obnevio.Imaging
{
    /// <summary>
    /// A decoded bitmap and its size in pixels.
    /// </summary>
    public class LfiBitmapSource : IDisposable
    {
        private Bitmap m_bitmap;

        protected LfiBitmapSource(Bitmap bitmap)
        {
            if (bitmap == null)
            {
                throw new ArgumentNullException("bitmap");
            }
            m_bitmap = bitmap;
        }

        public int PixelWidth
        {
            get { return Bitmap.Width; }
        }

        public int PixelHeight
        {
            get { return Bitmap.Height; }
        }

        internal Bitmap Bitmap
        {
            get
            {
                if (m_bitmap == null)
                {
                    throw new ObjectDisposedException(GetType().Name);
                }
                return m_bitmap;
            }
        }

        public void Dispose()
        {
            if (m_bitmap != null)
            {
                m_bitmap.Dispose();
                m_bitmap = null;
            }
        }
    }
}
