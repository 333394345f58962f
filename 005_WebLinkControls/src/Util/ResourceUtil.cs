/*
 * Extension helpers for web pages. One turns a repository exception into a user-facing message by
 * looking up a resource key for its error code, falling back to the exception's own text. The
 * other stores and reads typed values in an ASP.NET view state bag.
 */
using System;
using System.Resources;
using System.Security.Cryptography;
using System.Text;
using System.Web.Caching;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.Common;
using Web.Storage;
using Web.Util;
using WebLinkControls;

namespace Util
{
    /// <remarks>
    /// In some cases, this function is passed null; the exception's own message is then returned.
    /// </remarks>
    public static class ObnevioRepositoryExceptions
    {
        /// <summary>
        /// Reads ex.Message or ex.ErrorCode on every path, so ex itself must not be null.
        /// </summary>
        public static string GetLocalizedMessage(this Obnevio.RepositoryAccess.ObnevioRepositoryException ex, WebLinkControls.Internationalizer strings)
        {
            if (strings == null)
            {
                return ex.Message;
            }

            string str = string.Empty;
            // Each code either maps to a resource key in strings or keeps ex.Message; 790, 9001,
            // 9013 and 9245 keep the message, and 9010 and 9231 share the same bad-login key.
            switch (ex.ErrorCode)
            {
                case 9084:
                    str = strings.GetString("STR_SEARCH_TERM_INVALID"); //search expression is invalid
                    break;
                case 790:
                    str = ex.Message; //no message code
                    break;
                case 9001:
                    str = ex.Message; //no message code
                    break;
                case 9013:
                    str = ex.Message; //no message code
                    break;
                case 9158:
                    str = strings.GetString("STR_PASSWORD_TOOSHORT2");
                    break;
                case 9027:
                    str = strings.GetString("STR_PASSWORD_TOOSIMPLE2");
                    break;
                case 9113:
                    str = strings.GetString("STR_PASSWORD_USEDBEFORE");
                    break;
                case 9073:
                    str = strings.GetString("STR_PASSWORD_LOGIN_NOT_ALLOWED_MSG");
                    break;
                case 9074:
                    str = strings.GetString("STR_PASSWORD_CHANGE_FORBIDDEN");
                    break;
                case 9157:
                    str = strings.GetString("STR_PASSWORD_CONTAINUSERNAME");
                    break;
                case 9075:
                    str = strings.GetString("STR_PASSWORD_EXPIRED");
                    break;
                case 9245:
                    str = ex.Message; //no message code
                    break;
                case 9010:
                    str = strings.GetString("STR_BAD_LOGIN");
                    break;
                case 9011:
                    str = strings.GetString("STR_ACCOUNT_LOCKED_EXCEPTION_MSG");
                    break;
                case 9231:
                    str = strings.GetString("STR_BAD_LOGIN");
                    break;
                case 9020:
                    str = strings.GetString("STR_PW_TOO_LONG");
                    break;
                case 9182:
                    str = strings.GetString("STR_PARAM_MUST_BE_IN_QUOTES");
                    break;
                case 9085:
                    str = strings.GetString("STR_SEARCH_UNRECOGNIZED_CHARACTER");
                    break;
                case 9132:
                    str = strings.GetString("STR_SEARCH_ENGINE_INTERNAL_ERROR");
                    break; 
                default:
                    // Codes not listed above fall through to the repository's own message text.
                    str = ex.Message;
                    break;
            }
            return str;
        }
    }

    public static class ViewState
    {
        /// <summary>
        /// Stores under the given key, replacing any earlier value; GetValue reads it back.
        /// </summary>
        public static void SetValue(this System.Web.UI.StateBag ViewState, string propName, Object value)
        {
            ViewState[propName] = value;
        }

        public static T GetValue<T>(this System.Web.UI.StateBag ViewState, string propName, T defaultValue)
        {
            // A missing or null entry returns defaultValue. A stored value of another type throws
            // InvalidCastException, including boxed numbers: an int stored and read back as long
            // fails.
            return (T)(ViewState[propName] ?? defaultValue);
        }
    }

}
