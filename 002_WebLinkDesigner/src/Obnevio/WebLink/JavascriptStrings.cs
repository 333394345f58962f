using System;
using System.Collections.Generic;
using System.Globalization;
using System.Web;
using System.Web.Script.Serialization;
using WebLinkControls;
using WebLinkControls.HttpHandlers;
using WebLinkCommon;
using Obnevio.WebLink.Resources;

namespace Obnevio.WebLink
{
    /// <summary>
    /// Serves every interface string as a script defining window.stringCollection and
    /// window.GetString, so browser code can look strings up by key.
    /// </summary>
    public class JavascriptStrings : BaseIHttpHandlerClass
    {
        /// <summary>
        /// Override for cultureName in case we need to try using the current thread's culture name
        /// </summary>
        string cultureName = String.Empty;

        public override bool IsReusable
        {
            get { return false; }
        }

        public override void ProcessRequest(HttpContext context)
        {
            var Request = context.Request;
            var Response = context.Response;
            Language.SetThreadCulture(Request);
            // An explicit lang query value wins over the culture set on the thread from the
            // request.
            cultureName = 
                String.IsNullOrEmpty(Request.QueryString["lang"]) 
                ? Internationalizer.GetCurrentThreadLanguage() 
                : Request.QueryString["lang"];
            // The served script may be reused by caches for four minutes; the lang query value is
            // part of the cache variation so each language gets its own copy.
            Response.Cache.SetExpires(DateTime.Now.AddMinutes(4));
            Response.Cache.SetCacheability(HttpCacheability.Public);
            Response.Cache.VaryByHeaders.VaryByUnspecifiedParameters();
            Response.ContentType = "application/javascript";
            WriteStrings(Response);
        }

        /// <returns>All strings for this module</returns>
        [WLWebMethod]
        public Dictionary<string, string> GetAllStrings()
        {
            // A language stored in the session takes precedence here, unlike ProcessRequest, which
            // reads the lang query value instead.
            if(HttpContext.Current.Session["lang"] != null)
            {
                // If we have a language pref in our Session, the ensure consistent behavior by overriding that value.
                cultureName = HttpContext.Current.Session["lang"].ToString();
            }
            else
            {
                cultureName = Internationalizer.GetCurrentThreadLanguage();
            }
            return StringTable.GetAllStrings(CultureInfo.GetCultureInfo(cultureName));
        }

        /// <summary>
        /// window.GetString returns the key itself when the key is missing or its value is an empty
        /// string.
        /// </summary>
        private void WriteStrings(HttpResponse response)
        {
            //
            // Create stringCollection
            //
            response.Write(@"
window.stringCollection = " + GetStringCollection(cultureName) + @";

window.GetString = function(key)
{
    return window.stringCollection[key] || key;
}");
        }

        private string GetStringCollection(string cultureName)
        {
            return MakeStringCollection(cultureName);
        }

        /// <summary>
        /// Construct a JSON representation of a collection of all the strings contained in the JavascriptString*.resx files
        /// </summary>
        /// <param name="cultureName">The culture name to fetch</param>
        /// <returns>A string representing the strings collection</returns>
        private static string MakeStringCollection(string cultureName)
        {
            // GetCultureInfo throws for an unknown culture name, so a bad lang value fails the
            // whole request.
            Dictionary<string, string> serializableDictionary = StringTable.GetAllStrings(CultureInfo.GetCultureInfo(cultureName));
            JavaScriptSerializer serializer = new JavaScriptSerializer();
            return serializer.Serialize(serializableDictionary);
        }
    }
}
