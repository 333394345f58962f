/*
 * Helpers that translate repository metadata for the web controls. They map field number formats
 * to locale formats, parse and format numbers with the session locale, look up template ids for
 * entries, and compare or default field values. Number formatting goes through
 * ConvertField_FormatToLocale_Format for every format except Currency and Custom.
 * GetTemplateByEntryID builds on GetTemplateIDByEntryID before going to the connection's field
 * cache.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Obnevio.RepositoryAccess;
using WLConfigUtility;
using System.Globalization;

namespace WebLinkControls
{
	public class MetadataUtility
	{
		/// <summary>
		/// General maps to the locale's Custom format. None, Custom and any unlisted value have no
		/// mapping and throw ArgumentException, so callers must handle Custom before calling this.
		/// </summary>
		public static LocaleFormat ConvertField_FormatToLocale_Format(FieldFormat ff)
		{
			switch (ff)
			{
				case FieldFormat.IntNumber:
					return LocaleFormat.IntNumber;
				case FieldFormat.IntNumberLeadingZeros:
					return LocaleFormat.IntNumberLeadingZeros;
				case FieldFormat.TwoDecimalsNumber:
					return LocaleFormat.TwoDecimalsNumber;
				case FieldFormat.TwoDecimalsNumberLeadingZeros:
					return LocaleFormat.TwoDecimalsNumberLeadingZeros;
				case FieldFormat.FourDecimalsNumber:
					return LocaleFormat.FourDecimalsNumber;
				case FieldFormat.FourDecimalsNumberLeadingZeros:
					return LocaleFormat.FourDecimalsNumberLeadingZeros;
				case FieldFormat.General:
					return LocaleFormat.Custom;
				case FieldFormat.Currency:
					return LocaleFormat.Currency;
				case FieldFormat.Percent:
					return LocaleFormat.Percent;
				case FieldFormat.Scientific:
					return LocaleFormat.Scientific;
				case FieldFormat.None:
				case FieldFormat.Custom:
				default:
					throw new ArgumentException("No valid mapping exist for this Field_Format value.");
			}
		}

		/// <summary>
		/// Parses with the default number style using the two given separators. For example,
		/// "1.234,5" with decimal "," and thousands "." gives 1234.5.
		/// </summary>
		public static decimal ParseDecimal(string number, string decimalSeparator, string thousandsSeparator)
		{
			NumberFormatInfo provider = new NumberFormatInfo();
			provider.NumberDecimalSeparator = decimalSeparator;
			provider.NumberGroupSeparator = thousandsSeparator;

			return Decimal.Parse(number, provider);
		}
		/// <summary>
		/// A null number yields an empty string. Otherwise, Currency uses the currency code, Custom
		/// uses the pattern, and every other format goes through the mapping, which throws for
		/// None.
		/// </summary>
		public static string GetFormattedStringValue(WLConnection conn, FieldFormat format, string pattern, string currencyCode, object number)
		{
			if (number != null)
			{
				string formattedValue = "";
				SessionLocale session = conn.Session.GetSessionLocale();
				if (format == FieldFormat.Currency)
				{
					formattedValue = session.FormatCurrency(number, currencyCode);
				}
				else if ((int)format != (int)FieldFormat.Custom)
				{
					LocaleFormat lcf = ConvertField_FormatToLocale_Format(format);
					formattedValue = session.Format(number, lcf);
				}
				else
				{
					// if it's a custom field
					formattedValue = session.FormatCustom(number, pattern);
				}
				return formattedValue;
			}
			return "";
		}

		/// <summary>
		/// Null input returns null rather than an empty array. Each element, including null ones,
		/// becomes one string, and null elements give empty strings.
		/// </summary>
		public static string[] GetFormattedStringValues(WLConnection conn, FieldFormat format, string pattern, string currencyCode, object[] numbers)
		{
			if (numbers == null)
			{
				return null;
			}
			return numbers.Select(num => GetFormattedStringValue(conn, format, pattern, currencyCode, num)).ToArray();
		}

		public static bool GetEntryTemplateHasDynamicRule(WLConnection conn, EntryInfo curEntry)
		{
			if (string.IsNullOrEmpty(curEntry.TemplateName))
			{
				return false;
			}

			bool hasRule = conn.FieldCache.RetreiveTemplateHasDynamicRule(conn.Session, 0, curEntry.TemplateName);
			return hasRule;
		}

		/// <summary>
		/// Lists the single entry with only the template-id column and reads row 1. A null or
		/// DBNull datum gives -1.
		/// </summary>
		public static int GetTemplateIDByEntryID(Session sess, int entryID)
		{
            EntryListingSettings settings = new EntryListingSettings();
			settings.AddColumn(SystemColumn.TemplateId);

			using (SingleEntryListing list = new SingleEntryListing(entryID, settings, sess))
			{
				int templateID = -1;
				object val = list.GetDatum(1, SystemColumn.TemplateId);
				if (val != DBNull.Value && val != null)
				{
					templateID = (int)val;
				}
				return templateID;
			}
		}

		public static TemplateInfo GetTemplateByEntryID(Session session, int entryID, WLConnection conn)
		{
			int tID = GetTemplateIDByEntryID(session, entryID);
			// Zero or negative ids, including the -1 meaning no template, return null without
			// touching the cache.
			if (tID <= 0)
			{
				return null;
			}

			TemplateInfo template = conn.FieldCache.RetrieveTemplate(session, tID);
			return template;
		}

		public static bool IsTemplateField(TemplateInfo template, string fieldName)
		{
			if (template == null || string.IsNullOrEmpty(fieldName))
			{
				return false;
			}
			bool match = template.Fields.Where(f => f.Name == fieldName).Any();
			return match;
		}

		/// <summary>
		/// Two nulls are equal, and exactly one null is unequal. When value2 is a DateTime and
		/// value1 is a string, the string is parsed so a text date can match. If parsing fails, the
		/// error is logged at debug level and the raw string is compared, which cannot equal a
		/// DateTime.
		/// </summary>
		public static bool AreValuesEqual(object value1, object value2)
		{
			if (value1 == null && value2 == null)
				return true;
			else if ((value1 == null && value2 != null) || (value2 == null) && (value1 != null))
				return false;

			// Try to attempt to parse the string into a date time object
			try
			{
				if (value2.GetType() == typeof(DateTime) && value1 is string)
				{
					value1 = DateTime.Parse(value1 as string);
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Debug);
			}

			return value1.Equals(value2);
		}

		public static FieldValueCollection GetFieldDataDefaults(string templateName, TemplateInfo template, Session session)
		{
			FieldValueCollection valueCol = new FieldValueCollection();
			// A template passed in takes precedence; the name is used to fetch one only when
			// template is null.
			template = template ?? Template.GetInfo(templateName, true, session);

			foreach (FieldInfo currField in template.Fields)
			{
				// Only fields the user may both set on a new entry and modify contribute. Among
				// those, only date, time and date-time fields are added, keyed by field name.
				FieldRights rights = currField.GetEffectiveRights();
                if (!rights.HasFlag(FieldRights.ModifyOnNew))
                {
					continue;
				}
				if (!rights.HasFlag(FieldRights.Modify))
				{
					continue;
				}

				switch (currField.FieldType)
				{
					case FieldType.DateTime:
					case FieldType.Date:
					case FieldType.Time:
						object myNewDef = currField.DefaultValue;
						valueCol[currField.Name] = myNewDef;
						break;

					default:
						break;
				}
			}
			return valueCol;
		}

		public static List<int> GetAllTemplateIdsByEntriesIDs(Session session, int[] entryIds)
		{
			if (entryIds == null || entryIds.Length == 0)
			{
				return null;
			}
			List<int> templateIds = new List<int>();

			EntryListingSettings settings = new EntryListingSettings();
			settings.AddColumn(SystemColumn.TemplateId);
			using (SingleEntryListing list = new SingleEntryListing(entryIds, settings, session))
			{
				// Listing rows are 1-based. A null template id is stored as 0, so the result keeps
				// one item per row.
				for (int row = 1; row <= list.RowCount; row++)
				{
					object val = list.GetDatum(row, SystemColumn.TemplateId);
					if (val != null)
					{
						templateIds.Add((int)val);
					}
                    else
                    {
                        templateIds.Add(0) ;
					}
				}
			}
			return templateIds;
		}

		/// <summary>
		/// Converts the string representation of a field type to its enum value.
		/// </summary>
		/// <param name="s">The string repr. of this field type</param>
		/// <returns>The correct enum value for this string</returns>
		public static FieldType GetFieldType(string s)
		{
			// The enum value is the character code of the first character. An empty string throws
			// IndexOutOfRangeException.
			return (FieldType)(s[0]);
		}
	}
}
