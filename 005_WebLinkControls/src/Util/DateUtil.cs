/*
 * Extension methods that format a DateTime with the ar-SA culture's date formats, falling back to
 * en-US when that formatting throws, and that read a per-request Hijri preference from the user
 * settings.
 */
using System;
using System.Web;
using System.Web.UI;
using WebLinkControls;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.Common;
using System.Globalization;

namespace Util
{
    public static class DateTimeExtensions
    {
        private static System.Globalization.CultureInfo enUSCulture = new System.Globalization.CultureInfo("en-US");
        private static System.Globalization.CultureInfo arCulture = new System.Globalization.CultureInfo("ar-SA");

        public static string ToStringAsHijri(this DateTime dt, string formatter)
        {
            try
            {
                // ar-SA applies its own calendar to the pattern; if formatting throws, for example
                // for a date outside that calendar's range, the same pattern is applied with
                // en-US.
                return dt.ToString(formatter, arCulture.DateTimeFormat);
            }
            catch (Exception)
            {
                return dt.ToString(formatter, enUSCulture.DateTimeFormat);
            }
        }

        public static string ToStringAsHijri(this DateTime dt, FieldType ft)
        {
            if (ft == FieldType.DateTime)
            {
                return ToStringAsHijri(dt, "dd/MM/yyyy h:mm:ss tt");
            }
            else if (ft == FieldType.Date)
            {
                return ToStringAsHijri(dt, "dd/MM/yyyy");
            }
            else if (ft == FieldType.Time)
            {
                return ToStringAsHijri(dt, "h:mm:ss tt");
            }

            // Any other field type gives an empty string.
            return string.Empty;
        }
    }

    public static class Hijri
    {
        public static bool UsingHijri(this System.Web.UI.Page page)
        {
            try
            {
                return GlobalUserSettings.GetUseHijri(page.Request);
            }
            catch
            {
            }
            // Any exception while reading the setting, such as a page with no request available,
            // counts as not using Hijri.
            return false;
        }
    }
}
