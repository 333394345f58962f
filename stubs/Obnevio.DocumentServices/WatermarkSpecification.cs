// Stand-in for the document export SDK's WatermarkSpecification: a text watermark with optional header and footer lines.
using Obnevio.RepositoryAccess;

namespace Obnevio.DocumentServices
{
    /// <summary>
    /// A watermark drawn on every exported page. Span, HeaderScale and FooterScale are the share
    /// of the page width (in percent) that the text, header and footer take; 0 leaves that part
    /// out. Angle is in degrees counter-clockwise, Intensity the opacity in percent.
    /// </summary>
    public class WatermarkSpecification
    {
        public string Text { get; set; }

        public int Angle { get; set; }

        public int Span { get; set; }

        public WatermarkPosition Position { get; set; }

        public int Intensity { get; set; }

        public string HeaderText { get; set; }

        public int HeaderScale { get; set; }

        public string FooterText { get; set; }

        public int FooterScale { get; set; }
    }
}
