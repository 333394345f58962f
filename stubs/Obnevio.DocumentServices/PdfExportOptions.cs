// Stand-in for the document export SDK's PdfExportOptions: how pages are written into a PDF.
using System;

namespace Obnevio.DocumentServices
{
    [Flags]
    public enum PdfExportOptions
    {
        /// <summary>Page images are stored at the default JPEG quality rather than lossless.</summary>
        DefaultQuality = 0x1,
        /// <summary>Annotations are drawn as vector graphics on the page rather than added as PDF notes.</summary>
        AnnotationsAsVectorGraphics = 0x2,
        /// <summary>Asked for fast web view; the PDF writer here writes a plain (not linearized) file.</summary>
        Linearized = 0x4
    }
}
