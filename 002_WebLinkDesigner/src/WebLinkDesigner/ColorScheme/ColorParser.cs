/*
 * Converts between System.Drawing.Color values and the CSS color text used in theme files.
 * ToString writes opaque colors as #RRGGBB and translucent ones as rgba(). ParseColor reads #rgb,
 * #rrggbb, and rgb() or rgba() with plain or percent channels, and hands any other text to
 * Color.FromName.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace WebLinkDesigner.ColorScheme
{
    static class ColorParser
    {
        public static string ToString(Color c)
        {
            // Only alpha 255 uses hex, because the six-digit form has no alpha channel.
            if (c.A == 255)
            {
                // Hex digits are upper case, so red 255, green 128, blue 0 gives #FF8000.
                return string.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B);
            }
            // Alpha is scaled to 0..1 and printed in invariant N format, giving two decimals with
            // a period in any server culture; alpha 128 prints as 0.50, which ParseColor turns
            // back into 128.
            return string.Format(CultureInfo.InvariantCulture, "rgba({0:G},{1:G},{2:G},{3:N})", c.R, c.G, c.B, c.A/255.0);
        }
        public static Color ParseColor(string s)
        {
            // All whitespace is stripped first, so "rgb( 1, 2, 3 )" parses like "rgb(1,2,3)" and
            // the patterns below need no space handling.
            s = Regex.Replace(s, "\\s", "");
            // An empty value, such as GetAttributeValue's result for a missing rule, becomes white
            // instead of failing.
            if (s == "")
            {
                return Color.White;
            }

            int r, g, b;
            int a = 0xFF;
            // The prefix tests run in order, and rgba must come before rgb because every rgba
            // string also starts with "rgb".
            if (s[0] == '#')
            {
                // Parse as hex color.
                if (s.Length == 4)
                {
                    // Short hex repeats each digit, so multiplying by 17 maps 0xA to 170 (0xAA); a
                    // non-hex digit makes int.Parse throw FormatException.
                    r = int.Parse(s.Substring(1, 1), System.Globalization.NumberStyles.HexNumber)*17;
                    g = int.Parse(s.Substring(2, 1), System.Globalization.NumberStyles.HexNumber)*17;
                    b = int.Parse(s.Substring(3, 1), System.Globalization.NumberStyles.HexNumber)*17;
                }
                else if (s.Length == 7)
                {
                    r = int.Parse(s.Substring(1, 2), System.Globalization.NumberStyles.HexNumber);
                    g = int.Parse(s.Substring(3, 2), System.Globalization.NumberStyles.HexNumber);
                    b = int.Parse(s.Substring(5, 2), System.Globalization.NumberStyles.HexNumber);
                }
                else
                {
                    // Any other length after '#', such as the nine-character #rrggbbaa form, is
                    // rejected.
                    throw new ArgumentException("invalid color format: " + s);
                }
            }
            else if (s.StartsWith("rgba"))
            {
                // Parse as rgba color.
                if (s.Contains('%'))
                {
                    // Channels are whole-number percentages, but the alpha is still a 0..1
                    // fraction.
                    var rgbaRe = new Regex("rgba\\((\\d+)%,(\\d+)%,(\\d+)%,(\\d+(?:\\.\\d+)?)\\)");
                    Match m = rgbaRe.Match(s);
                    if (m.Success)
                    {
                        // Percentages scale by 2.55 and round, so 100% gives 255 and 20% gives 51.
                        r = (int)Math.Round((int.Parse(m.Groups[1].Value))*2.55);
                        g = (int)Math.Round((int.Parse(m.Groups[2].Value))*2.55);
                        b = (int)Math.Round((int.Parse(m.Groups[3].Value))*2.55);
                        // Alpha is parsed as an invariant decimal and rounded to even: 0.5 gives
                        // 127.5, which rounds to 128.
                        a = (int)Math.Round(decimal.Parse(m.Groups[4].Value, CultureInfo.InvariantCulture) * 255);
                    }
                    else
                    {
                        throw new ArgumentException("invalid color format: " + s);
                    }
                }
                else
                {
                    var rgbaRe = new Regex("rgba\\((\\d+),(\\d+),(\\d+),(\\d+(?:\\.\\d+)?)\\)");
                    Match m = rgbaRe.Match(s);
                    if (m.Success)
                    {
                        r = int.Parse(m.Groups[1].Value);
                        g = int.Parse(m.Groups[2].Value);
                        b = int.Parse(m.Groups[3].Value);
                        a = (int) Math.Round(decimal.Parse(m.Groups[4].Value, CultureInfo.InvariantCulture)*255);
                    }
                    else
                    {
                        throw new ArgumentException("invalid color format: " + s);
                    }
                }
            }
            else if (s.StartsWith("rgb"))
            {
                // Parse as rgb color.
                if (s.Contains('%'))
                {
                    var rgbRe = new Regex(@"rgb\((\d+)%,(\d+)%,(\d+)%\)");
                    Match m = rgbRe.Match(s);
                    if (m.Success)
                    {
                        r = (int)Math.Round((int.Parse(m.Groups[1].Value))*2.55);
                        g = (int)Math.Round((int.Parse(m.Groups[2].Value))*2.55);
                        b = (int)Math.Round((int.Parse(m.Groups[3].Value))*2.55);
                    }
                    else
                    {
                        throw new ArgumentException("invalid color format: " + s);
                    }
                }
                else
                {
                    var rgbRe = new Regex(@"rgb\((\d+),(\d+),(\d+)\)");
                    Match m = rgbRe.Match(s);
                    if (m.Success)
                    {
                        r = int.Parse(m.Groups[1].Value);
                        g = int.Parse(m.Groups[2].Value);
                        b = int.Parse(m.Groups[3].Value);
                    }
                    else
                    {
                        throw new ArgumentException("invalid color format: " + s);
                    }
                }
            }
            else
            {
                // Parse as a color name.
                return Color.FromName(s);
            }
            // Color.FromArgb throws ArgumentException if any component is outside 0..255, for
            // example for rgb(300,0,0) or 200%.
            return Color.FromArgb(a, r, g, b);
        }

    }
}
