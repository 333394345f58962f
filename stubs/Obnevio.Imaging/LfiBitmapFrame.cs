// Stand-in for the imaging SDK's LfiBitmapFrame: one page of an image to encode.
using System;

namespace Obnevio.Imaging
{
    public class LfiBitmapFrame
    {
        public LfiBitmapFrame(LfiBitmapSource source)
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }
            Source = source;
        }

        internal LfiBitmapSource Source { get; private set; }
    }
}
