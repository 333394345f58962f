/*
 * Decides which document extensions count as HTML5 audio or video, maps each to a MIME type, and
 * builds the handler URL and script used to show them. The static constructor reads the "media"
 * configuration section once into two case-insensitive extension-to-MIME maps, one for audio and
 * one for video. If that fails, it falls back to a built-in set. Every lookup method reads only
 * these maps, checking video before audio. Unsupported extensions yield false or an empty string,
 * and the document-level checks log and return false on any error.
 */
using Obnevio.RepositoryAccess;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using WebLinkCommon;
using WebLinkControls;

namespace WebLinkControls.Media
{
    public class MediaHelper
    {
        /// <summary>
        /// Both maps hold extension to lowercased MIME type and compare keys ignoring case, so
        /// "MP4" and "mp4" find the same entry.
        /// </summary>
        private static Dictionary<string, string> s_audioMap;
        private static Dictionary<string, string> s_videoMap;

        static MediaHelper()
        {
            try
            {
                MediaSection msection = ConfigurationManager.GetSection("media") as MediaSection;

                // The patterns are unanchored and case-insensitive, so any MIME containing
                // "audio/" or "video/" followed by at least one character matches; entries
                // matching neither are dropped.
                Regex audioRegex = new Regex("audio/.+", RegexOptions.IgnoreCase);
                Regex videoRegex = new Regex("video/.+", RegexOptions.IgnoreCase);
                
                s_audioMap = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                s_videoMap = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

                foreach (MediaExtensionElement elem in msection.Extensions)
                {
                    // Audio is tested first, and a repeated extension overwrites the earlier entry
                    // through the indexer assignment.
                    if (audioRegex.IsMatch(elem.Mime))
                    {
                        s_audioMap[elem.Extension] = elem.Mime.ToLower();
                    }
                    else if (videoRegex.IsMatch(elem.Mime))
                    {
                        s_videoMap[elem.Extension] = elem.Mime.ToLower();
                    }
                }
            }
            catch (Exception e)
            {
                //if there is a misconfiguration of the configuration section, default to the supported HTML5 media types
                //until the server is restarted and the correct configuration can be loaded

                s_audioMap = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                // These fresh dictionaries replace any partly filled maps from the try block, so
                // no configured entry survives a failure.
                s_audioMap["mp3"] = "audio/mpeg";
                s_audioMap["wav"] = "audio/wav";
                s_audioMap["opus"] = "audio/ogg";
                s_audioMap["oga"] = "audio/ogg";

                s_videoMap = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                s_videoMap["mp4"] = "video/mp4";
                s_videoMap["webm"] = "video/webm";
                s_videoMap["ogg"] = "video/ogg";
                s_videoMap["ogv"] = "video/ogg";

                WLConfigUtility.Logger.WriteLogEntry(e, WLConfigUtility.WLLogLevel.Error);
            }
        }

        

        public static bool IsSupportedMedia(int docid)
        {
            // Needs a live HttpContext with a session, since the connection is looked up from the
            // current request.
            WLConnection conn = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, HttpContext.Current.Request, true);
            return IsSupportedMedia(WLConnection.GetEFileInfo(docid, conn));
        }

        public static bool IsSupportedMedia(EFileInfo efileInfo)
        {
            try
            {
                // A null record or one that is not an electronic document is never media, whatever
                // its extension.
                if (efileInfo == null || !efileInfo.IsEdoc) { return false; }

                return IsSupportedMediaExtension(efileInfo.Extension);
            }
            catch (Exception e)
            {
                WLConfigUtility.Logger.WriteLogEntry(e, WLConfigUtility.WLLogLevel.Error);
                return false;
            }
        }

        public static bool IsSupportedMedia(DocumentInfo docInfo)
        {
            try
            {
                if (docInfo == null || !docInfo.IsElectronicDocument) { return false; }

                return IsSupportedMediaExtension(docInfo.Extension);
            }
            catch (Exception e)
            {
                WLConfigUtility.Logger.WriteLogEntry(e, WLConfigUtility.WLLogLevel.Error);
                return false;
            }
        }

        /// <summary>
        /// Dictionary lookups throw ArgumentNullException on a null extension; only the
        /// IsSupportedMedia overloads catch that and turn it into false.
        /// </summary>
        public static bool IsSupportedMediaExtension(string extension)
        {
            return IsSupportedVideoExtension(extension) || IsSupportedAudioExtension(extension);
        }

        public static bool IsSupportedVideoExtension(string extension)
        {
            return s_videoMap.ContainsKey(extension);
        }

        public static bool IsSupportedAudioExtension(string extension)
        {
            return s_audioMap.ContainsKey(extension);
        }
        
        public static string GetMediaHandlerUrl(int id)
        {
            WLConnection conn = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, HttpContext.Current.Request, true);

            // The tick count differs from call to call, so each generated URL is distinct; the
            // connection's DbOrRepoParam is appended as is.
            return string.Format("mediahandler.ashx?id={0}&t={1}&{2}", id, DateTime.Now.Ticks, conn.DbOrRepoParam);
        }

        public static string GetMediaMimeType(EFileInfo efileInfo)
        {
            return GetMediaMimeType(efileInfo.Extension);
        }

        public static string GetMediaMimeType(string extension)
        {
            // Video is checked first, so an extension present in both maps gets its video MIME
            // type.
            if (IsSupportedVideoExtension(extension))
            {
                return GetVideoMimeType(extension);
            }
            else if (IsSupportedAudioExtension(extension))
            {
                return GetAudioMimeType(extension);
            }

            // Empty string, not null, is the result for anything unsupported.
            return string.Empty;
        }

        public static string GetVideoMimeType(string extension)
        {
            if (!IsSupportedVideoExtension(extension))
            {
                return string.Empty;
            }

            return s_videoMap[extension];
        }

        public static string GetAudioMimeType(string extension)
        {
            if (!IsSupportedAudioExtension(extension))
            {
                return string.Empty;
            }

            return s_audioMap[extension];
        }

        public static string GetShowMediaJavascript(HttpRequest request, string dbOrRepoParam, string name, int id, string extension)
        {
            // This overload uses the browse page for the same repository parameter as the page
            // argument.
            return GetShowMediaJavascript(request, dbOrRepoParam, name, id, extension, "browse.aspx?" + dbOrRepoParam);
            }

        public static string GetShowMediaJavascript(HttpRequest request, string dbid, string name, int id, string extension, string page)
        {
            // Host is the request's scheme, authority and application path, followed by a slash.
            string host = string.Format("{0}://{1}{2}/", request.Url.Scheme, request.Url.Authority, request.ApplicationPath);

            string[] args = new string[]
            {
                dbid,
                name,
                id.ToString(),
                GetMediaHandlerUrl(id),
                GetMediaMimeType(extension),
                host,
                page
            };

            // serialize to JSON
            var ser = new System.Web.Script.Serialization.JavaScriptSerializer();

            // Each value is emitted as a quoted, escaped JavaScript string literal, and the args
            // order fixes each value's position in the showVideo call; the script returns false
            // after the call and ignores any script error.
            return "try { globalMediaDisplay.showVideo(" + string.Join(",", args.Select(s => ser.Serialize(s)))
                    + "); return false; } catch (e) {}";
        }
    }
}
