/*
 * Serves the localized string table to browser code in two ways. ProcessRequest writes JavaScript
 * that sets window.stringCollection to the table as JSON, plus a window.GetString lookup, and
 * takes its culture from the lang query parameter or else the thread's language. GetAllStrings
 * returns the table as a dictionary, with the culture taken from the first Accept-Language entry.
 * Each call loads the strings through a new Internationalizer.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Web;
using System.Web.Script.Serialization;
using WebLinkControls.HttpHandlers;

namespace WebLinkControls
{
    internal class JavascriptStrings : BaseIHttpHandlerClass
    {
        /// <summary>
        /// Stored on the instance and overwritten by every request. IsReusable returns false, so
        /// ASP.NET does not reuse one instance across requests and they do not share this field.
        /// </summary>
        private string cultureName = string.Empty;

        #region ================================================ PUBLIC ====
        public override bool IsReusable
        {
            get { return false; }
        }

        public override void ProcessRequest(HttpContext context)
        {
            HttpRequest request = context.Request;
            HttpResponse response = context.Response;

            // Check for the language 
            cultureName = string.IsNullOrEmpty(request.QueryString["lang"]) ?
                          Internationalizer.GetCurrentThreadLanguage() : request.QueryString["lang"];

            // Public caching lets the script be stored for four minutes.
            response.Cache.SetExpires(DateTime.Now.AddMinutes(4));
            response.Cache.SetCacheability(HttpCacheability.Public);
            response.Cache.VaryByHeaders.VaryByUnspecifiedParameters();
            response.ContentType = "application/javascript";

            WriteStrings(response);
        }

        [WLWebMethod]
        public Dictionary<string, string> GetAllStrings()
        {
            // Check for the language
            cultureName = "";
            if( HttpContext.Current.Request.UserLanguages != null && HttpContext.Current.Request.UserLanguages.Length > 0 ) { 
                cultureName = Internationalizer.UserLanguagesParser( HttpContext.Current.Request.UserLanguages[ 0 ] );
            } else {
                cultureName = Internationalizer.GetCurrentThreadLanguage();
            }

            // Get culture info for the selected language
            CultureInfo cultureInfo = CultureInfo.GetCultureInfo(cultureName);

            // Load Internationlized strings
            Internationalizer i18n = new Internationalizer();
            i18n.LoadStrings();

            return i18n.GetAllStrings(cultureInfo);
        }
        #endregion

        #region =============================================== PRIVATE ====
        private void WriteStrings(HttpResponse response)
        {
            // Uses || so that a missing key, or one whose value is an empty string, returns the
            // key itself; for example, GetString("X") returns "X" when X is absent.
            response.Write
                (
                    "\r\nwindow.stringCollection = " + GetStringCollection(cultureName) +
                           ";\r\n\r\nwindow.GetString = function(key)\r\n" +
                           "{\r\n" +
                               "    return window.stringCollection[key] || key;\r\n" +
                           "}"
                );
        }

        private string GetStringCollection(string cultureName)
        {
                return MakeStringCollection(cultureName);
        }

        private static string MakeStringCollection(string cultureName)
        {
            // Get culture info for the selected language
            CultureInfo cultureInfo = CultureInfo.GetCultureInfo(cultureName);

            // Load Internationlized strings
            Internationalizer i18n = new Internationalizer();
            i18n.LoadStrings();
            Dictionary<string, string> allStrings = i18n.GetAllStrings(cultureInfo);

            // Serialize the dictionary to a JSON equivalent
            JavaScriptSerializer oSerializer = new JavaScriptSerializer();
            return oSerializer.Serialize(allStrings);
        }
        #endregion
    }
}
