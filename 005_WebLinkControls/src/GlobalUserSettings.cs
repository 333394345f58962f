using System;
using System.Web;

namespace WebLinkControls
{
    public class GlobalUserSettings
    {
        #region Constants
        public const string DOC_VIEW_PREFS_COOKIE_NAME = "DocViewPreferences"; // image and media preferences
        public const string EDOC_OPEN_COOKIE_NAME = "EdocOpenPreferences"; // when to open edoc files in a document viewer
        public const string LANGUAGE_COOKIE_NAME = "LanguagePreferences"; // language and internationalization preferences
        public const string EXPORT_COOKIE_NAME = "ExportPreferences"; // preferences when exporting
        public const string MEDIA_STREAMING_COOKIE_NAME = "StreamingPreferences"; // media streaming preferences
        public const string PDF_OPEN_COOKIE_NAME = "PdfOpenPreferences"; // when to open pdf files in a document viewer
        #endregion

        #region Shared general setting methods
        /// <summary>Sets a preference value in the given cookie</summary>
        /// <param name="request">The request of the sender</param>
        /// <param name="response">The response of the sender</param>
        /// <param name="cookieName">Name of the cookie to add</param>
        /// <param name="key">Name of the key</param>
        /// <param name="value">Value of the key</param>
        public static void SetCookie(HttpRequest request, HttpResponse response, string cookieName, string key, string value)
        {
            // Reuses a cookie already written in this response, so several keys set in one request
            // end up in the same cookie.
            HttpCookie cookie = response.Cookies[cookieName];
            if (cookie == null)
            {
                cookie = new HttpCookie(cookieName);
                cookie.HttpOnly = true;
                response.Cookies.Add(cookie);
            }

            // localhost does not support domains
            if (request.Url.Host == "localhost")
                cookie.Path = request.ApplicationPath;

            // expire in one year
            cookie.Expires = DateTime.Now.AddYears(1);
            // Each cookie holds several keys; setting one leaves the other keys already in the
            // response cookie intact.
            cookie.Values[key] = value;
        }
        #endregion

        #region Media Streaming
        /// <summary>Determines whether the client has elected to allow media streaming or only allow media downloading</summary>
        /// <param name="request">The request of the sender</param>
        public static bool GetAllowMediaStreaming(HttpRequest request)
        {
            // Streaming is on unless the cookie holds a non-empty "Stream" value;
            // SetAllowMediaStreaming writes "no" to turn it off and "" to allow.
            bool allow = true;
            HttpCookie streamCookie = request.Cookies[MEDIA_STREAMING_COOKIE_NAME];
            if (streamCookie != null)
            {
                allow = String.IsNullOrEmpty(streamCookie.Values["Stream"]);
            }
            return allow;
        }

        /// <summary>Sets the client preference for allowing media streaming or only allowing media downloading</summary>
        /// <param name="request">The request of the sender</param>
        /// <param name="response">The response of the sender</param>
        /// <param name="allow">Flag for whether to allow this feature</param>
        public static void SetAllowMediaStreaming(HttpRequest request, HttpResponse response, bool allow)
        {
            SetCookie(request, response, MEDIA_STREAMING_COOKIE_NAME, "Stream", allow ? "" : "no");
        }
        #endregion

        #region PDF document view open
        /// <summary>Open PDF in the Document Viewer by default</summary>
        public static bool GetOpenPdfAsDoc(WLConnection conn, HttpRequest request)
        {
            // The server-side user setting is the default; any PDF cookie overrides it, with a
            // non-empty "docviewer" meaning true and an empty one false.
            bool openInDocViewer = conn.SettingsCache.GetUserSettings(conn).OpenPdfAsDoc;
            HttpCookie pdfCookie = request.Cookies[PDF_OPEN_COOKIE_NAME];
            if (pdfCookie != null)
            {
                openInDocViewer = !String.IsNullOrEmpty(pdfCookie.Values["docviewer"]);
            }
            return openInDocViewer;
        }

        /// <summary>Set open PDF in the Document Viewer by default</summary>
        public static void SetOpenPdfAsDoc(HttpRequest request, HttpResponse response, bool openInDocViewer)
        {
            SetCookie(request, response, PDF_OPEN_COOKIE_NAME, "docviewer", openInDocViewer ? "yes" : "");
        }
        #endregion

        #region Edoc document open
        /// <summary>Flag for whether eDoc files should be opened in the Web Client application</summary>
        public static bool GetOpenEdocAsDoc(WLConnection conn, HttpRequest request)
        {
            // Same rule as for PDF: the user setting applies only when there is no eDoc cookie.
            bool openInDocViewer = conn.SettingsCache.GetUserSettings(conn).OpenEdocAsDoc;
            HttpCookie edocCookie = request.Cookies[EDOC_OPEN_COOKIE_NAME];
            if (edocCookie != null)
            {
                openInDocViewer = !String.IsNullOrEmpty(edocCookie.Values["docviewer"]);
            }
            return openInDocViewer;
        }

        /// <summary>Sets the flag for whether eDoc files should be opened in the Web Client application</summary>
        /// <param name="request">The request of the sender</param>
        /// <param name="response">The response of the sender</param>
        /// <param name="openInDocViewer">Current state of the cookie</param>
        public static void SetOpenEdocAsDoc(HttpRequest request, HttpResponse response, bool openInDocViewer)
        {
            SetCookie(request, response, EDOC_OPEN_COOKIE_NAME, "docviewer", openInDocViewer ? "yes" : "");
        }
        #endregion

        #region Image and media quality
        /// <summary>Returns flag for whether media and images should be shown in high quality</summary>
        /// <param name="request">The HttpRequest</param>
        public static bool GetHighImageQuality(HttpRequest request)
        {
            // High quality is the default; once the cookie exists, an empty or missing key turns
            // it off.
            bool highQuality = true;
            HttpCookie highQualityCookie = request.Cookies[DOC_VIEW_PREFS_COOKIE_NAME];
            if (highQualityCookie != null)
            {
                highQuality = !String.IsNullOrEmpty(highQualityCookie.Values["HighImageQuality"]);
            }
            return highQuality;
        }

        /// <summary>Returns the color to highlight search hits in images</summary>
        /// <param name="conn">The connection of the current user</param>
        public static string GetImageSearchHitColor(WLConnection conn)
        {
            return conn.SettingsCache.GetUserSettings(conn).ImageSearchHitColor;
        }
        #endregion

        #region Arabic calendar
        /// <summary>Flag for whether Arabic date should be in the Hijri format or Gregorian format</summary>
        /// <param name="request">The request of the sender</param>
        public static bool GetUseHijri(HttpRequest request)
        {
            bool useHijri = false;
            try
            {
                // The Hijri cookie is read only when the browser's first language begins with
                // "ar"; a tag shorter than two characters throws and the catch leaves false.
                if (request.UserLanguages != null && request.UserLanguages.Length > 0 &&  
                    request.UserLanguages[0].Substring(0, 2) == "ar")
                {
                    HttpCookie useHijriCookie = request.Cookies[LANGUAGE_COOKIE_NAME];
                    if (useHijriCookie != null)
                    {
                        useHijri = !String.IsNullOrEmpty(useHijriCookie.Values["UseHijri"]);
                    }
                }
            }
            catch { }
            return useHijri;
        }

        /// <summary>Sets the flag for whether Arabic date should be in the Hijri format or Gregorian format</summary>
        /// <param name="request">The request of the sender</param>
        /// <param name="response">The response of the sender</param>
        /// <param name="useHijri">Current state of the cookie</param>
        public static void SetUseHijri(HttpRequest request, HttpResponse response, bool useHijri)
        {
            SetCookie(request, response, LANGUAGE_COOKIE_NAME, "UseHijri", useHijri ? "yes" : "");
        }
        #endregion

        #region Export
        /// <summary>Returns state of the export cookie</summary>
        /// <param name="request">The request of the sender</param>
        public static bool GetExportAnnotations(HttpRequest request)
        {
            bool export = true;

            HttpCookie exportCookie = request.Cookies[EXPORT_COOKIE_NAME];
            if (exportCookie != null)
            {
                try
                {
                    // An empty or missing key keeps the default true; a value Convert.ToBoolean
                    // cannot parse also keeps it, through the catch.
                    if (!String.IsNullOrEmpty(exportCookie.Values["Annotate"]))
                    {
                        export = Convert.ToBoolean(exportCookie.Values["Annotate"]);
                    }
                }
                catch {}
            }

            return export;
        }

        /// <summary>Sets the cookie which represents the state of the export cookie</summary>
        /// <param name="request">The request of the sender</param>
        /// <param name="response">The response of the sender</param>
        /// <param name="export">Current state of the cookie</param>
        public static void SetExportAnnotations(HttpRequest request, HttpResponse response, bool export)
        {
            SetCookie(request, response, EXPORT_COOKIE_NAME, "Annotate", export ? "true" : "false");
        }

        /// <summary>Returns the state of the ShowRedactions cookie</summary>
        /// <param name="request">The request of the sender</param>
        public static bool GetExportShowRedactions(HttpRequest request)
        {
            // Redactions default to off, unlike annotations.
            bool export = false;

            HttpCookie exportCookie = request.Cookies[EXPORT_COOKIE_NAME];
            if (exportCookie != null)
            {
                try
                {
                    if (!String.IsNullOrEmpty(exportCookie.Values["ShowRedactions"]))
                    {
                        export = Convert.ToBoolean(exportCookie.Values["ShowRedactions"]);
                    }
                }
                catch { }
            }

            return export;
        }

        /// <summary>Sets the cookie which represents the state of the ShowRedactions cookie</summary>
        /// <param name="request">The request of the sender</param>
        /// <param name="response">The response of the sender</param>
        /// <param name="export">Current state of the cookie</param>
        public static void SetExportShowRedactions(HttpRequest request, HttpResponse response, bool export)
        {
            SetCookie(request, response, EXPORT_COOKIE_NAME, "ShowRedactions", export ? "true" : "false");
        }
        #endregion 

        #region common
        /// <summary>Resets all WebLink cookies</summary>
        /// <param name="request">The HttpRequest</param>
        /// <param name="response">The HttpResponse</param>
        public static void Reset(HttpRequest request, HttpResponse response)
        {
            string[] cookieNames = new string[] { 
                "BrowseColumns",  // user column cookie
                "SearchColumns",  // search column cookie
                GlobalUserSettings.DOC_VIEW_PREFS_COOKIE_NAME, // image and media preferences
                GlobalUserSettings.EDOC_OPEN_COOKIE_NAME, // when to open edoc files in a document viewer
                GlobalUserSettings.LANGUAGE_COOKIE_NAME, // language and internationalization preferences
                GlobalUserSettings.EXPORT_COOKIE_NAME, // preferences when exporting
                GlobalUserSettings.MEDIA_STREAMING_COOKIE_NAME, // media streaming preferences
                GlobalUserSettings.PDF_OPEN_COOKIE_NAME}; // when to open pdf files in a document viewer
            foreach (string cookieName in cookieNames)
            {
                if (request.Cookies[cookieName] != null)
                {
                    // Removing from the request keeps later reads in this request from seeing the
                    // old values; the expired response cookie makes the browser drop it.
                    request.Cookies.Remove(cookieName);
                    HttpCookie newCookie = new HttpCookie(cookieName);
                    newCookie.HttpOnly = true;
                    // at the path the cookie was set at (SetCookie, ColumnSelect8), as a browser drops only that one
                    if (request.Url.Host == "localhost" || cookieName.EndsWith("Columns"))
                        newCookie.Path = request.ApplicationPath;
                    newCookie.Expires = DateTime.Now.AddDays(-1); // expire immediately
                    response.Cookies.Add(newCookie); // remove and add the cookie so that the browser knows to remove
                }
            }
        }
        #endregion
    }
}
