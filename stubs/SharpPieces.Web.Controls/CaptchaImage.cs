// Stand-in for the third-party SharpPieces captcha control: a random text drawn as an inline PNG, kept in the session.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace SharpPieces.Web.Controls
{
    public class CaptchaImage : WebControl
    {
        private const string Letters = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789";
        private static readonly Random s_random = new Random();

        public CaptchaImage() : base(HtmlTextWriterTag.Img)
        {
        }

        private string SessionKey
        {
            get { return "CaptchaImage_" + UniqueID; }
        }

        /// <summary>The text the image shows; a new one is made when there is none.</summary>
        public string Text
        {
            get
            {
                string text = Page.Session[SessionKey] as string;
                if (text == null)
                {
                    ResetText();
                    text = (string)Page.Session[SessionKey];
                }
                return text;
            }
        }

        public void ResetText()
        {
            char[] text = new char[5];
            lock (s_random)
            {
                for (int i = 0; i < text.Length; i++)
                    text[i] = Letters[s_random.Next(Letters.Length)];
            }
            Page.Session[SessionKey] = new string(text);
        }

        public bool IsValid(string userText, bool caseSensitive)
        {
            return string.Equals(userText, Text, caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase);
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Src, "data:image/png;base64," + Convert.ToBase64String(Draw(Text)));
            writer.AddAttribute(HtmlTextWriterAttribute.Alt, "");
        }

        private static byte[] Draw(string text)
        {
            using (var bitmap = new Bitmap(150, 50))
            using (var g = Graphics.FromImage(bitmap))
            using (var font = new Font(FontFamily.GenericMonospace, 24, FontStyle.Bold))
            using (var stream = new MemoryStream())
            {
                g.Clear(Color.White);
                lock (s_random)
                {
                    for (int i = 0; i < 8; i++)
                        g.DrawLine(Pens.LightGray, s_random.Next(150), s_random.Next(50), s_random.Next(150), s_random.Next(50));
                }
                g.DrawString(text, font, Brushes.DarkSlateGray, 8, 8);
                bitmap.Save(stream, ImageFormat.Png);
                return stream.ToArray();
            }
        }
    }
}
