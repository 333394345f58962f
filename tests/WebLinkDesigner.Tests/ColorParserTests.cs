/*
 * Checks that ColorParser reads every CSS colour form the theme uses (three- and six-digit hex,
 * rgb with numbers or percentages, rgba, names, and the empty string as white), rejects malformed
 * ones, and writes colours back so that parsing the written text gives the same ARGB value.
 */
using System.Drawing;
using WebLinkDesigner.ColorScheme;
using Xunit;

namespace WebLinkDesigner.Tests
{
    // The theme reader turns the colours of the generated CSS section into System.Drawing colours with ColorParser,
    // and the theme writer writes them back with ColorParser.ToString.
    public class ColorParserTests
    {
        [Fact]
        public void ParsesEveryCssColourFormTheThemeUses()
        {
            // Each digit of the short hex form is doubled: "a" gives 0xAA, "3" gives 0x33 and "f"
            // gives 0xFF.
            Assert.Equal(Color.FromArgb(0xAA, 0x33, 0xFF), ColorParser.ParseColor("#a3f"));
            Assert.Equal(Color.FromArgb(0x12, 0x34, 0x56), ColorParser.ParseColor("#123456"));
            Assert.Equal(Color.FromArgb(1, 2, 3), ColorParser.ParseColor("rgb(1, 2, 3)"));
            // Percentages are scaled to 255, so 20% gives 0.2 × 255 = 51.
            Assert.Equal(Color.FromArgb(255, 51, 0), ColorParser.ParseColor("rgb(100%,20%,0%)"));
            // The alpha fraction is scaled to 255: 0.5 × 255 = 127.5, which comes out as 128.
            Assert.Equal(Color.FromArgb(128, 10, 20, 30), ColorParser.ParseColor("rgba(10,20,30,0.5)"));
            Assert.Equal(Color.White, ColorParser.ParseColor(""));
            Assert.Equal(Color.Red.ToArgb(), ColorParser.ParseColor("red").ToArgb());
        }

        [Fact]
        public void RejectsMalformedColours()
        {
            Assert.Throws<System.ArgumentException>(() => ColorParser.ParseColor("#12345"));
            Assert.Throws<System.ArgumentException>(() => ColorParser.ParseColor("rgb(1,2)"));
        }

        [Fact]
        public void WritesOpaqueAsHexAndTransparentAsRgba()
        {
            Assert.Equal("#0A141E", ColorParser.ToString(Color.FromArgb(10, 20, 30)));
            // Alpha 128 is written as 128 / 255 ≈ 0.502, rounded to two places as 0.50; an opaque
            // colour goes to hex instead.
            Assert.Equal("rgba(10,20,30,0.50)", ColorParser.ToString(Color.FromArgb(128, 10, 20, 30)));
            Color c = Color.FromArgb(64, 1, 2, 3);
            Assert.Equal(c.ToArgb(), ColorParser.ParseColor(ColorParser.ToString(c)).ToArgb());
        }
    }
}
