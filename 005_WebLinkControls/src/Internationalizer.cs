using System;
using System.Collections.Generic;
using System.Globalization;
using System.Resources;
using System.Threading;
using System.Web;
using WLConfigUtility;

namespace WebLinkControls
{
    /// <summary>
    /// Localized strings of the controls (the resource class Strings) in the language chosen for the request.
    /// LoadStrings picks the culture; a key missing from that culture falls back to the neutral (English) strings.
    /// </summary>
    public class Internationalizer
    {
        private CultureInfo m_culture;

        /// <summary>
        /// Takes the thread's UI culture, which Global sets from the session or the request for each request.
        /// </summary>
        public void LoadStrings()
        {
            m_culture = Thread.CurrentThread.CurrentUICulture;
        }

        /// <summary>
        /// Takes the first language the browser accepts; without one, the thread's UI culture. Asynchronous
        /// handlers call this because their thread's culture is not set from the request.
        /// </summary>
        public void LoadStrings(HttpContext context)
        {
            string[] userLanguages = context != null ? context.Request.UserLanguages : null;
            if (userLanguages != null && userLanguages.Length > 0)
            {
                m_culture = CultureInfo.GetCultureInfo(UserLanguagesParser(userLanguages[0]));
            }
            else
            {
                LoadStrings();
            }
        }

        public bool LoadedStrings()
        {
            return m_culture != null;
        }

        public string GetString(string key)
        {
            if (m_culture == null)
            {
                LoadStrings();
            }
            return GetString(key, m_culture);
        }

        public string GetString(string key, string cultureName)
        {
            return GetString(key, string.IsNullOrEmpty(cultureName) ? m_culture : CultureInfo.GetCultureInfo(cultureName));
        }

        private static string GetString(string key, CultureInfo culture)
        {
            // A missing or empty string yields the key itself, so callers never receive null.
            string value = Strings.ResourceManager.GetString(key, culture);
            if (string.IsNullOrEmpty(value))
            {
                return key;
            }
            return value.Replace("$productName", WLConfigHelper.ProductName);
        }

        public string Localize(Ocr_State state)
        {
            return GetString("STR_" + state);
        }

        /// <summary>
        /// Every string of the culture, falling back to the neutral strings for keys the culture lacks.
        /// </summary>
        public Dictionary<string, string> GetAllStrings(CultureInfo cultureInfo)
        {
            var retVal = new Dictionary<string, string>();
            ResourceSet neutral = Strings.ResourceManager.GetResourceSet(CultureInfo.InvariantCulture, true, true);
            foreach (System.Collections.DictionaryEntry entry in neutral)
            {
                string key = entry.Key.ToString();
                retVal[key] = GetString(key, cultureInfo);
            }
            return retVal;
        }

        public static string GetCurrentThreadLanguage()
        {
            return Thread.CurrentThread.CurrentUICulture.Name;
        }

        public static string GetCurrentCultureName()
        {
            return Thread.CurrentThread.CurrentUICulture.Name;
        }

        /// <summary>
        /// Turns one Accept-Language entry ("fr-CA;q=0.8", "de") into the name of a specific culture; an entry that
        /// names no culture gives English.
        /// </summary>
        public static string UserLanguagesParser(string userLanguage)
        {
            string lang = (userLanguage ?? "").Split(';')[0].Trim();
            try
            {
                if (lang.Length > 0 && lang != "*")
                {
                    return CultureInfo.CreateSpecificCulture(lang).Name;
                }
            }
            catch (ArgumentException)
            {
                // CultureNotFoundException: not a culture this server knows.
            }
            return "en-US";
        }
    }
}
