/*
 * Turns repository field values into display strings. GetFieldAsString calls GetFieldAsStringList,
 * which first splits multi-value fields into items and then chooses a formatter by field type.
 * Dates and times go through GetDateTimeFormattedAsString and LocaleDateTimeConverter, using the
 * browser's first preferred language when one is sent. Numbers use the session locale's
 * formatting, and other values go through GetFieldObjectAsString. Exceptions during conversion are
 * swallowed, so callers get a partial or empty list rather than an error.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Obnevio.RepositoryAccess;
using WebLinkControls;

namespace Util
{
    public class FieldValueHelper
    {
        /// <summary>
        /// Only the six date and time formats map one-to-one; every other FieldFormat, including
        /// Custom, falls back to ShortDate.
        /// </summary>
        public static LocaleFormat GetLocaleFormat(FieldFormat fFormat)
        {
            switch (fFormat)
            {
                case FieldFormat.LongDate: return LocaleFormat.LongDate;
                case FieldFormat.LongDateTime: return LocaleFormat.LongDateTime;
                case FieldFormat.LongTime: return LocaleFormat.LongTime;
                case FieldFormat.ShortDate: return LocaleFormat.ShortDate;
                case FieldFormat.ShortDateTime: return LocaleFormat.ShortDateTime;
                case FieldFormat.ShortTime: return LocaleFormat.ShortTime;
            }
            return LocaleFormat.ShortDate;
        }

        /// <summary>
        /// Formats the date/time metadata provided by the given values into a formatted string.
        /// </summary>
        /// <param name="culture">The current UI culture.</param>
        /// <param name="fieldInfo">The field info that describes the field.</param>
        /// <param name="locale">The session locale.</param>
        /// <param name="dateFormat">The date format.</param>
        /// <param name="fieldValue">The actual value of the field.</param>
        public static string GetDateTimeFormattedAsString(CultureInfo culture, FieldInfo fieldInfo, SessionLocale locale, LocaleFormat dateFormat, object fieldValue)
        {
            string formattedDate = "";
          
            object tempValue = fieldValue;
            // A time-only value is placed on 1970-01-01 so that the DateTime formatters below can
            // handle it; only its time part carries meaning.
            if (tempValue is Obnevio.RepositoryAccess.Common.TimeOfDay)
            {
                tempValue = ((Obnevio.RepositoryAccess.Common.TimeOfDay)tempValue).ToDateTime(1970, 1, 1);
            }

            // Custom with an empty pattern does not use this branch: it goes to
            // LocaleDateTimeConverter, where Custom maps to ShortDate.
            if (fieldInfo.Format == FieldFormat.Custom && !string.IsNullOrEmpty(fieldInfo.FormatPattern))
            {
                // A null value gives an empty string. Any other value must be a DateTime after the
                // TimeOfDay conversion, or the cast throws back to the caller.
                formattedDate += (tempValue == null ? string.Empty : locale.FormatCustom((DateTime)tempValue, fieldInfo.FormatPattern));
            }
            else
            {
                formattedDate += (tempValue == null ? string.Empty : LocaleDateTimeConverter(culture, locale, (DateTime)tempValue, fieldInfo.Format));
            }
            return formattedDate;
        }

        /// <summary>
        /// Converts the locale's date and time string to use the field format that the administrator defined.
        /// </summary>
        /// <param name="culture">The current UI culture.</param>
        /// <param name="locale">The session locale.</param>
        /// <param name="date">The date.</param>
        /// <param name="format">The admin-configured field format.</param>
        public static string LocaleDateTimeConverter(CultureInfo culture, SessionLocale locale, DateTime date, Obnevio.RepositoryAccess.FieldFormat format)
        {
            LocaleFormat localeFormat = GetLocaleFormat(format);
            string s = locale.Format(date, localeFormat);

            // Each branch formats with the .NET pattern of the passed culture, for example the
            // browser language chosen by GetFieldAsStringList, rather than with the session
            // locale.
            if (localeFormat == LocaleFormat.ShortDate)
            {
                s = date.ToString(culture.DateTimeFormat.ShortDatePattern, culture);
            }
            else if (localeFormat == LocaleFormat.LongDate)
            {
                s = date.ToString(culture.DateTimeFormat.LongDatePattern, culture);
            }
            else if (localeFormat == LocaleFormat.ShortDateTime)
            {
                // Short date plus long time, so seconds are shown; with en-US patterns this gives
                // the shape "M/d/yyyy h:mm:ss tt".
                s = string.Format("{0} {1}", date.ToString(culture.DateTimeFormat.ShortDatePattern, culture), date.ToString(culture.DateTimeFormat.LongTimePattern, culture));
            }
            else if (localeFormat == LocaleFormat.LongDateTime)
            {
                // The full pattern is the long date followed by the long time.
                s = date.ToString(culture.DateTimeFormat.FullDateTimePattern, culture);
            }
            else if (localeFormat == LocaleFormat.ShortTime)
            {
                s = date.ToString(culture.DateTimeFormat.ShortTimePattern, culture);
            }
            else if (localeFormat == LocaleFormat.LongTime)
            {
                s = date.ToString(culture.DateTimeFormat.LongTimePattern, culture);
            }
            return s;
        }

        public static List<string> GetFieldAsStringList(FieldInfo fieldInfo, object fieldValue, bool usingHijri)
        {
            List<string> fieldList = new List<string>();
            // Starts as one item holding the raw value, even when it is null, so a single-value
            // null field yields one empty string.
            List<object> valueList = new List<object>{fieldValue};
            if (fieldInfo.IsMultiValue)
            {
                try
                {
                    // The cast to object[] works for reference-type arrays. A value-type array
                    // such as int[] throws here, and valueList keeps the whole array as its one
                    // item.
                    object[] valueArray = fieldValue is Array ? (object[])fieldValue : new object[] { fieldValue };
                    valueList = new List<object>(valueArray);
                }
                catch (Exception)
                {
                }
            }

            // Any exception stops the loop, and the strings added so far are returned; if the
            // third of five values fails, two strings come back.
            try
            {
                if (valueList != null)
                {
                    FieldType type = fieldInfo.FieldType;
                    if (type == FieldType.Time || type == FieldType.Date || type == FieldType.DateTime)
                    {
                        // The cast to ObnevioObject gives access to the session that owns the
                        // field, and its locale.
                        SessionLocale locale = ((ObnevioObject)fieldInfo).Session.GetSessionLocale();
                        CultureInfo culture = locale.Session.Locale;
                        // This needs a current HTTP request. Without one, the exception lands in
                        // the outer catch before anything is added, and the list comes back empty.
                        if (System.Web.HttpContext.Current.Request.UserLanguages != null
                            && System.Web.HttpContext.Current.Request.UserLanguages.Length > 0)
                        {
                            // Only the first Accept-Language entry is used. If GetCultureInfo
                            // rejects the parsed name, the outer catch returns an empty list.
                            var userLanguage = Internationalizer.UserLanguagesParser(
                                 System.Web.HttpContext.Current.Request.UserLanguages[0]);
                            culture = CultureInfo.GetCultureInfo(userLanguage);
                        }
                        LocaleFormat dateFormat = GetLocaleFormat(fieldInfo.Format);

                        for (int i = 0; i < valueList.Count; i++)
                        {
                            object o = valueList[i];
                            fieldList.Add(GetDateTimeFormattedAsString(culture, fieldInfo, locale, dateFormat, o));
                        }
                    }
                    else if (type == FieldType.Number)
                    {
                        SessionLocale locale = ((ObnevioObject)fieldInfo).Session.GetSessionLocale();
                        LocaleFormat format = LocaleFormat.General;
                        // Percent, Scientific and Currency map to the matching locale format;
                        // every other number format uses General.
                        if (fieldInfo.Format == FieldFormat.Percent) format = LocaleFormat.Percent;
                        else if (fieldInfo.Format == FieldFormat.Scientific) format = LocaleFormat.Scientific;
                        else if (fieldInfo.Format == FieldFormat.Currency) format = LocaleFormat.Currency;

                        for (int i = 0; i < valueList.Count; i++)
                        {
                            object o = valueList[i];
                            // A Custom pattern takes precedence, then Currency, which formats with
                            // the field's own currency, then the format chosen above.
                            if (fieldInfo.Format == FieldFormat.Custom && !string.IsNullOrEmpty(fieldInfo.FormatPattern))
                            {
                                fieldList.Add(o == null ? string.Empty : locale.FormatCustom(o, fieldInfo.FormatPattern));
                            }
                            else if (fieldInfo.Format == FieldFormat.Currency)
                            {
                                fieldList.Add(o == null ? string.Empty : locale.FormatCurrency(o, fieldInfo.Currency));
                            }
                            else
                            {
                                fieldList.Add(o == null ? string.Empty : locale.Format(o, format));
                            }
                        }
                    }
                    else
                    {
                        for (int i = 0; i < valueList.Count; i++)
                        {
                            object o = valueList[i];
                            // Values that are neither dates nor numbers use the invariant-style
                            // conversion below, so dates inside such fields appear in the sortable
                            // form.
                            fieldList.Add(o == null ? string.Empty : GetFieldObjectAsString(o));
                        }
                    }
                }
                else
                {
                    fieldList.Add(string.Empty);
                }
            }
            catch (Exception)
            {
            }
            return fieldList;
        }

        public static string GetFieldAsString(Obnevio.RepositoryAccess.FieldInfo fieldInfo, object fieldValue, bool usingHijri)
        {
            var fieldAsList = GetFieldAsStringList(fieldInfo, fieldValue, usingHijri);
            // One item is returned as is. Otherwise the items are joined with ", ", so an empty
            // list becomes "".
            if (fieldAsList.Count == 1) return fieldAsList[0];
            return string.Join(", ", fieldAsList);
        }

        /// <summary>
        /// Gets the field object as string. Date/time values are written in the sortable ("s") format
        /// with an unspecified kind, so no time zone offset is added.
        /// </summary>
        static string GetFieldObjectAsString(object val)
        {
            // A TimeOfDay of 14:05 becomes "1970-01-01T14:05:00". A string is returned unchanged,
            // and any other type uses its own ToString.
            if (val == null) return "";

            //treat string as special case
            if (val is string) return (string)val;

            //treat timeofday as special case
            if (val is Obnevio.RepositoryAccess.Common.TimeOfDay)
            {
                val = ((Obnevio.RepositoryAccess.Common.TimeOfDay)val).ToDateTime(1970, 1, 1);
            }

            //treat datetime as special case
            if (val is DateTime)
            {
                DateTime dt = (DateTime)val;
                dt = DateTime.SpecifyKind(dt, DateTimeKind.Unspecified);
                return dt.ToString("s");
                
            }
            return val.ToString();
        }

        /// <summary>
        /// Returns a composite format string for string.Format: "d" is the short date, "T" the long
        /// time and "G" the short date with the long time. Other field types get an empty string.
        /// </summary>
        public static string GetDateTimeFormatString(FieldType ft)
        {
            string fmt = string.Empty;

            switch (ft)
            {
                case FieldType.Date:
                    fmt = "{0:d}";
                    break;
                case FieldType.Time:
                    fmt = "{0:T}";
                    break;
                case FieldType.DateTime:
                    fmt = "{0:G}";
                    break;
            }

            return fmt;
        }
    }
}
