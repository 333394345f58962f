using System;
using System.Globalization;
using System.Threading;
using System.Web;

namespace WebLinkCommon
{
    /// <summary>
    /// Sets the culture of the request thread from the browser's languages or a stored choice.
    /// </summary>
    public static class Language
    {
        /// <summary>
        /// Culture used when no language of the request is a known culture.
        /// </summary>
        public const string DEFAULT_CULTURE = "en-US";

        public static bool Is64BitOS
        {
            get { return Environment.Is64BitOperatingSystem; }
        }

        public static bool IsRunningAs64Bit
        {
            get { return Environment.Is64BitProcess; }
        }

        /// <summary>
        /// Sets the thread's culture and UI culture from the request's Accept-Language list, in
        /// the browser's order; the first known culture wins, else DEFAULT_CULTURE.
        /// </summary>
        public static void SetThreadCulture(HttpRequest request)
        {
            string[] languages = (request == null) ? null : request.UserLanguages;
            if (languages != null)
            {
                foreach (string language in languages)
                {
                    // "de-DE;q=0.8" is read as "de-DE".
                    string name = language;
                    int quality = name.IndexOf(';');
                    if (quality >= 0)
                    {
                        name = name.Substring(0, quality);
                    }
                    CultureInfo culture = ToCulture(name.Trim());
                    if (culture != null)
                    {
                        SetCultures(culture, culture);
                        return;
                    }
                }
            }
            CultureInfo fallback = ToCulture(DEFAULT_CULTURE);
            SetCultures(fallback, fallback);
        }

        /// <summary>
        /// Sets the UI culture from language and the formatting culture from culture; an empty
        /// culture means the language's. An unknown language leaves the thread as it is.
        /// </summary>
        public static void SetThreadCulture(string language, string culture)
        {
            CultureInfo uiCulture = ToCulture(language);
            if (uiCulture == null)
            {
                return;
            }
            CultureInfo formatCulture = string.IsNullOrEmpty(culture) ? uiCulture : (ToCulture(culture) ?? uiCulture);
            SetCultures(formatCulture, uiCulture);
        }

        private static void SetCultures(CultureInfo culture, CultureInfo uiCulture)
        {
            Thread.CurrentThread.CurrentCulture = culture;
            Thread.CurrentThread.CurrentUICulture = uiCulture;
        }

        /// <summary>
        /// The specific culture for a language tag, or null when the tag names no culture.
        /// Chinese script tags map to the culture that uses the script (zh-Hans to zh-CN,
        /// zh-Hant to zh-HK).
        /// </summary>
        private static CultureInfo ToCulture(string name)
        {
            if (string.IsNullOrEmpty(name) || name == "*")
            {
                return null;
            }
            if (name.Equals("zh-Hans", StringComparison.OrdinalIgnoreCase))
            {
                name = "zh-CN";
            }
            else if (name.Equals("zh-Hant", StringComparison.OrdinalIgnoreCase))
            {
                name = "zh-HK";
            }
            try
            {
                CultureInfo culture = CultureInfo.CreateSpecificCulture(name);
                // An unknown tag comes back as the invariant culture on some runtimes.
                return culture.Equals(CultureInfo.InvariantCulture) ? null : culture;
            }
            catch (ArgumentException)
            {
                return null;
            }
        }
    }
}
