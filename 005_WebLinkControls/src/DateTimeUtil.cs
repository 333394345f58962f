/*
 * Formats dates for the web layer. One path uses the locale of the current HTTP session's
 * repository connection; the other builds a fixed, culture-independent year/month/day
 * hour:minute:second string.
 */
using System;
using System.Web;
using System.Web.SessionState;

using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
	public class DateTimeUtil
	{
        static private SessionLocale Locale
        {
            get
            {
                HttpSessionState sessionState = HttpContext.Current.Session;
                WLConnection curConn = WLConnectionManager.GetConnectionHelper(sessionState, HttpContext.Current.Request, true);
                return curConn.Session.GetSessionLocale();
            }
        }
		public static string GetString(DateTime time, string format)
		{
			return Locale.FormatCustom(time, format);
		}

		public static string ToDateTimeServerFormat(DateTime dt)
		{
			// Each part is zero-padded and hours use the 24-hour clock, so hour 9 becomes "09".
			string date = String.Format("{0:0000}/{1:00}/{2:00} {3:00}:{4:00}:{5:00}", dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second);
			return date;
		}
	}
}
