/*
 * Loads part of a PNG page through BitmapProcessor, scales it to a tile and decodes the returned
 * bytes to check the tile's size and colours. The load must come before Resize and GetData. The
 * page is built with known colours so the expected pixels follow from the crop.
 */
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Obnevio.WebAccess.Presentation;
using Xunit;

namespace WebLinkCommon.Tests
{
    public class BitmapProcessorTests
    {
        /// <summary>
        /// A 100 x 50 page: its left half red, its right half blue.
        /// </summary>
        private static string MakePage()
        {
            // A random name so that parallel runs never share a page file; the finally block
            // deletes it.
            string path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".png");
            using (var page = new Bitmap(100, 50))
            using (var graphics = Graphics.FromImage(page))
            {
                graphics.FillRectangle(Brushes.Red, 0, 0, 50, 50);
                graphics.FillRectangle(Brushes.Blue, 50, 0, 50, 50);
                page.Save(path, ImageFormat.Png);
            }
            return path;
        }

        [Fact]
        public void ATileAtThePageEdgeIsClippedAndScaledFromItsOwnPixels()
        {
            string path = MakePage();
            try
            {
                using (var processor = new BitmapProcessor())
                {
                    processor.SetCropPadding(8);
                    // Asks for x 52..116 and y 20..84 on a 100 x 50 page. Clipping gives x 52..100
                    // (width 48) and y 20..50 (height 30), and the clipped flag is set.
                    var crop = new Rectangle(52, 20, 64, 64);
                    bool clipped = false;
                    Assert.True(processor.LoadBitmapRectFromPath(null, path, ref crop, ref clipped));
                    Assert.True(clipped);
                    Assert.Equal(new Rectangle(52, 20, 48, 30), crop);

                    // The 48 x 30 clip is halved on both axes.
                    processor.Resize(24, 15, true);
                    using (var tile = new Bitmap(new MemoryStream(processor.GetData())))
                    {
                        Assert.Equal(new Size(24, 15), tile.Size);
                        // The padding reaches into the red half, but the tile shows only blue.
                        Color edge = tile.GetPixel(1, 7);
                        Assert.True(edge.B > 200 && edge.R < 40, edge.ToString());
                    }

                    // Lies wholly to the right of the 100-pixel-wide page, so the load reports
                    // false.
                    var outside = new Rectangle(120, 0, 10, 10);
                    Assert.False(processor.LoadBitmapRectFromPath(null, path, ref outside, ref clipped));
                }
            }
            finally
            {
                File.Delete(path);
            }
        }
    }
}
