// Stand-in for the document export SDK's DocumentPageFormat: the image format a page is exported in.
namespace Obnevio.DocumentServices
{
    public enum DocumentPageFormat
    {
        /// <summary>Colour JPEG.</summary>
        JpegTc,
        /// <summary>Greyscale JPEG.</summary>
        DocPageFormatJpegGray,
        /// <summary>PNG.</summary>
        Png,
        /// <summary>Uncompressed bitmap (BMP).</summary>
        Fit_Bitmap
    }
}
