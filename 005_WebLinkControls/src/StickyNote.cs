/*
 * Places one note marker as an absolutely positioned div over a page image, tinted with the note's
 * color and labelled with its index. ShowNote builds the div once, then on every call recomputes
 * its position from the stored page coordinates, rotation and scale; LoadViewState calls it so a
 * note restored on postback is rebuilt. All settings live in ViewState and the int properties
 * unbox directly, so each must be set before ShowNote reads it. The tinted background GIF is
 * cached under ~/images/stickies by color name and created on first use by blending a base bitmap
 * toward that color.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Drawing.Imaging;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;

namespace WebLinkControls
{
    internal class StickyNote : WebControl, INamingContainer
    {
        private HtmlGenericControl DisplayDiv;

        private HtmlGenericControl NumberDiv;

        /// <summary>
        /// ALPHA is the share of the base bitmap's own color kept in each tinted pixel; the rest
        /// comes from the note color.
        /// </summary>
        protected double ALPHA = 0.4;

        /// <summary>
        /// WHITE is the 24-bit code of pure white, the base-bitmap color that maps to the
        /// transparent palette entry.
        /// </summary>
        private int WHITE = int.Parse("FFFFFF", NumberStyles.HexNumber);
        protected Color TRANSPARENT = System.Drawing.Color.FromArgb(0, 255, 255, 255);

        internal StickyNote()
        {
        }

        internal void ShowNote()
        {
            int XPos, YPos;
            string ImgPath;

            // The divs are created only on the first call, so later calls just move and relabel
            // the existing marker.
            if (DisplayDiv == null)
            {
                DisplayDiv = new HtmlGenericControl("div");
                DisplayDiv.Style["position"] = "absolute";
                DisplayDiv.Attributes["class"] = "StickyNote";
                // When no cached GIF exists and generating one fails, the color is reset to a
                // fixed value so the URL below still names a color; that image's existence is not
                // checked here.
                if (!StickyNoteImageExists(Color) && !GenerateStickyNoteImage(Color))
                    Color = "00FFFF";
                ImgPath = HttpContext.Current.Request.ApplicationPath + "/images/stickies/";

                DisplayDiv.Style["background-image"] = "url(" + ImgPath + Color + ".gif)";

                Controls.Add(DisplayDiv);

                NumberDiv = new HtmlGenericControl("div");
                NumberDiv.ID = "NumberDiv";
                NumberDiv.Attributes["class"] = "StickyNoteNumber";
                DisplayDiv.Controls.Add(NumberDiv);
            }

            // Stored coordinates are in unrotated page space and each case maps them into the
            // rotated image. For a 1000 by 800 image and a note at (100, 200), rotation 90 gives
            // (800 - 200, 100) = (600, 100). A rotation other than 90, 180 or 270 keeps the
            // coordinates unchanged.
            switch (Rotation)
            {
                case 90:
                    XPos = ImageHeight - YPosition;
                    YPos = XPosition;
                    break;
                case 180:
                    XPos = ImageWidth - XPosition;
                    YPos = ImageHeight - YPosition;
                    break;
                case 270:
                    XPos = YPosition;
                    YPos = ImageWidth - XPosition;
                    break;
                default:
                    XPos = XPosition;
                    YPos = YPosition;
                    break;
            }
            // Scale is read as parts of 10000, so 5000 halves positions: a rotated X of 600
            // becomes left 300px.
            DisplayDiv.Style["left"] = Convert.ToString(XPos * Scale / 10000) + "px";
            DisplayDiv.Style["top"] = Convert.ToString(YPos * Scale / 10000) + "px";
            DisplayDiv.Attributes["title"] = Text;
            // DisplayX and DisplayY keep the rotated but unscaled coordinates on the element.
            DisplayDiv.Attributes["DisplayX"] = XPos.ToString();
            DisplayDiv.Attributes["DisplayY"] = YPos.ToString();

            NumberDiv.InnerText = Index.ToString();
        }

        internal int ImageWidth
        {
            get { return (int)ViewState["ImageWidth"]; }
            set { ViewState["ImageWidth"] = value; }
        }

        internal int ImageHeight
        {
            get { return (int)ViewState["ImageHeight"]; }
            set { ViewState["ImageHeight"] = value; }
        }

        internal string Text
        {
            get { return (string)ViewState["Text"]; }
            set { ViewState["Text"] = value; }
        }

        internal int XPosition
        {
            get { return (int)ViewState["XPosition"]; }
            set { ViewState["XPosition"] = value; }
        }

        internal int YPosition
        {
            get { return (int)ViewState["YPosition"]; }
            set { ViewState["YPosition"] = value; }
        }

        internal string Color
        {
            get
            {
                string ret = (string)ViewState["Color"];
                // Both getter and setter validate, so a bad value already in ViewState is also
                // rejected on read.
                ValidateColor(ret);
                return ret;
            }
            set
            {
                ValidateColor(value);
                ViewState["Color"] = value;
            }
        }

        private static void ValidateColor(string color)
        {
            // Accepts up to eight hex digits in either case; the error message shows the
            // upper-cased form.
            color = color.ToUpperInvariant(); // ignore case
            if (color.Length <= 8 && color.All(c => Char.IsDigit(c) || ('A' <= c && c <= 'F')))
                return;
            throw new ArgumentException("Invalid color: '" + color + "'");
        }

        internal int Index
        {
            get { return (int)ViewState["Index"]; }
            set { ViewState["Index"] = value; }
        }

        internal int Scale
        {
            get { return (int)ViewState["Scale"]; }
            set { ViewState["Scale"] = value; }
        }

        internal int Rotation
        {
            get { return (int)ViewState["Rotation"]; }
            set { ViewState["Rotation"] = value; }
        }

        protected override void LoadViewState(object savedState)
        {
            base.LoadViewState(savedState);
            ShowNote();
        }

        private bool StickyNoteImageExists(string color)
        {
            // Checks the mapped disk folder, while ShowNote builds the browser URL from the
            // application path; both point at images/stickies.
            string StickyPath = this.Page.MapPath("~/images/stickies");
            return System.IO.File.Exists(StickyPath + "\\" + color + ".gif");
        }

        private bool GenerateStickyNoteImage(string color)
        {
            string StickyPath = Page.MapPath("~/images/stickies");
            // The first six characters are read as red, green and blue hex pairs, so a color needs
            // at least six; any further characters do not affect the tint but stay in the file
            // name.
            int red = int.Parse(color.Substring(0, 2), NumberStyles.HexNumber);
            int green = int.Parse(color.Substring(2, 2), NumberStyles.HexNumber);
            int blue = int.Parse(color.Substring(4, 2), NumberStyles.HexNumber);

            System.Drawing.Image out_bmp = GetMaskedImage(StickyPath + "\\base.bmp", red, green, blue);
            try
            {
                // Only a save failure returns false for ShowNote's fallback; errors while reading
                // or tinting the base bitmap happen before the try and propagate.
                out_bmp.Save(StickyPath + "\\" + color + ".gif", ImageFormat.Gif);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        private System.Drawing.Image GetMaskedImage(string location, int red, int green, int blue)
        {
            // The whole file is copied into memory and closed before decoding, so the base bitmap
            // file is not held open during processing.
            FileStream output = new FileStream(location, FileMode.Open, FileAccess.Read, FileShare.Read);
            byte[] buffer = new byte[output.Length];
            output.Read(buffer, 0, (int)output.Length);
            output.Close();

            MemoryStream ms = new MemoryStream(buffer);
            System.Drawing.Image img = System.Drawing.Image.FromStream(ms);
            Bitmap in_bmp = (Bitmap)img;
            int base_width = img.Width;
            int base_height = img.Height;
            Bitmap out_bmp = new Bitmap(base_width, base_height, PixelFormat.Format8bppIndexed);

            ColorPalette out_pal = out_bmp.Palette;
            Dictionary<int, int> palMap = new Dictionary<int, int>();

            // Palette entry 0 is transparent and reserved for white; palMap maps each 24-bit
            // output color code to its palette index, and i is the next free index.
            out_pal.Entries[0] = TRANSPARENT;
            palMap.Add(WHITE, 0);
            int i = 1;
            Rectangle boundRect = new Rectangle(0, 0, base_width, base_height);
            BitmapData bmpData = out_bmp.LockBits(boundRect, ImageLockMode.WriteOnly, out_bmp.PixelFormat);

            for (int y = 0; y < base_height; y++)
            {
                for (int x = 0; x < base_width; x++)
                {
                    Color orig_pixel = in_bmp.GetPixel(x, y);
                    int cur_red = orig_pixel.R;
                    int cur_green = orig_pixel.G;
                    int cur_blue = orig_pixel.B;
                    int orig_code = cur_red * 256 * 256 + cur_green * 256 + cur_blue;
                    Color masked_pixel = TRANSPARENT;
                    // Non-white pixels blend toward the note color: with ALPHA 0.4, an original
                    // 100 and a target 255 give 0.4*100 + 0.6*255 = 193. The code is then
                    // recomputed from the blended color, so lookup is keyed by output color and a
                    // blend landing exactly on white shares the transparent entry.
                    if (orig_code != WHITE)
                    {
                        int masked_red = (int)(ALPHA * cur_red + (1 - ALPHA) * red);
                        int masked_green = (int)(ALPHA * cur_green + (1 - ALPHA) * green);
                        int masked_blue = (int)(ALPHA * cur_blue + (1 - ALPHA) * blue);
                        Color masked = System.Drawing.Color.FromArgb(masked_red, masked_green, masked_blue);
                        orig_code = masked_red * 256 * 256 + masked_green * 256 + masked_blue;
                        masked_pixel = masked;
                    }
                    int pixel_val;
                    // Each distinct output color takes a palette slot the first time it appears;
                    // later pixels of that color reuse it.
                    if (palMap.ContainsKey(orig_code))
                    {
                        pixel_val = palMap[orig_code];
                    }
                    else
                    {
                        pixel_val = i;
                        out_pal.Entries[pixel_val] = masked_pixel;
                        palMap.Add(orig_code, pixel_val);
                        i++;
                    }
                    // In 8-bit indexed format each pixel is one byte, so its offset is the row
                    // stride times y plus x.
                    System.Runtime.InteropServices.Marshal.WriteByte(bmpData.Scan0, bmpData.Stride * y + x, Convert.ToByte(pixel_val));
                }
            }
            out_bmp.UnlockBits(bmpData);

            // Palette hands back a copy, so the edited entries take effect only once assigned back
            // here.
            out_bmp.Palette = out_pal;
            ms.Close();
            return (System.Drawing.Image)out_bmp;
        }
    }
}
