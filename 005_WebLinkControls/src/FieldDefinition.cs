/*
 * Builds client-facing descriptions of repository fields and formats numbers for display.
 * FieldDefinition's constructor copies field metadata from FieldInfo, normalises the default value
 * and the constraint, and picks number-format hints. It also loads list values and the caller's
 * rights from the connection's field cache. FormatAndLocalizeNumber then renders a number with the
 * session locale, using the kind of format, pattern and currency code those hints carry.
 * BasicFieldDefinition is a lighter copy holding only identity and type, and FieldFormRuleInfo
 * holds rule data with non-null defaults.
 */
using System;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;

using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Common;
using WLConfigUtility;


namespace WebLinkControls
{
	public class FieldDefinition
	{
        public int id;
        public string name;
        public int type;
        public int containingTemplateCount;

		public object defaultValue;
		public object defaultStrValue;
		public FieldFormat format;
		public string pattern;
		public string currencyFormat;

		public string regex;
		public string regexErrorMsg;
		
		public bool required;
		public int size;
		public bool multiValue;

		public int groupId;

		public bool canModify;
		public bool canModifyOnNew;
		public bool canRead;

		public string[] listValues;
        public int listLength;

        public bool hasFieldFormRule;
        public FieldFormRuleInfo rule;
        public bool isIndexed;

		protected internal FieldDefinition()
		{
		}
		public FieldDefinition(FieldInfo field, WLConnection conn)
		{
			this.id = field.Id;
			this.name = field.Name;
			this.type = (int)field.FieldType;
			this.containingTemplateCount = field.ContainingTemplateCount;
            this.isIndexed = field.IsIndexed;

			this.defaultValue = field.DefaultValue;
			
			// Converted first so the DateTime branch below also handles it. After both steps, any
			// date or time default is held as a string, not as a DateTime.
			if(this.defaultValue is TimeOfDay)
			{
				// Time-only default values are placed on 1970-01-01.
				this.defaultValue = ((TimeOfDay)this.defaultValue).ToDateTime(1970, 01, 01);
			}

			if(this.defaultValue is DateTime)
			{
				this.defaultValue = DateTimeUtil.ToDateTimeServerFormat((DateTime)this.defaultValue);
			}
			

			this.regex = field.Constraint;
			this.required = field.IsRequired;
			// Size only applies to string fields; every other type gets 0.
			this.size = (field.FieldType == FieldType.String ? field.Length : 0);
			this.multiValue = field.IsMultiValue;
			this.regexErrorMsg = field.ConstraintError;
			this.groupId = 0;

			this.format = field.Format;
			this.pattern = field.FormatPattern;
			this.currencyFormat = "";

			// These all have equivalents in xsd/xpath
			if (!string.IsNullOrEmpty(this.regex))
				this.regex = regex.Replace("[[:alnum:]]", "[A-Za-z0-9]").Replace("[[:word:]]", "[\\w]").Replace("[[:alpha:]]", "[A-Za-z]").Replace("[[:blank:]]", "[ \\t]").Replace("[[:cntrl:]]", "[\\x00-\\x1F\\x7F]").Replace("[[:digit:]]", "[\\d]")
				.Replace("[[:graph:]]", "[\\x21-\\x7E]").Replace("[[:lower:]]", "[a-z]").Replace("[[:print:]]", "[\\x20-\\x7E]").Replace("[[:punct:]]", "[-!\"#$%&'()*+,./:;<=>?@[\\\\\\]_`{|}~]")
				.Replace("[[:space:]]", "\\s").Replace("[[:upper:]]", "[A-Z]").Replace("[[:xdigit:]]", "[A-Fa-f0-9]");

			SessionLocale session = field.Session.GetSessionLocale();

			// Only number fields get format hints. Custom keeps its pattern, Currency stores the
			// currency code, and Scientific and Percent replace the pattern with a marker key.
			// None, General and other formats leave the pattern as copied above.
			if (field.FieldType == FieldType.Number)
			{
				if (field.Format != FieldFormat.None && field.Format != FieldFormat.General)
				{
					if ((int)field.Format == (int)FieldFormat.Custom)
					{
						this.pattern = field.FormatPattern;
					}
					else
					{
						switch (field.Format)
						{
							case FieldFormat.Currency:
								this.currencyFormat = field.Currency;
								break;
							case FieldFormat.Scientific:
								this.pattern = "FIELD_FORMAT_SCIENTIFIC";
								break;
							case FieldFormat.Percent:
								this.pattern = "FIELD_FORMAT_PERCENT";
								break;
							default:
								break;
						}
					}
				}
			}

			// Field values or lists
			// if field is a list, fill out the values.
			FieldItemList list = null;

			if (field.FieldType == FieldType.List)
			{
				list = (FieldItemList)conn.FieldCache.RetrieveListValues(field);
			}

			// Only List fields query the cache. For any other type, or when the cache returns
			// null, listValues is null and listLength is 0.
			if (list != null)
			{
				this.listValues = list.ToArray();
				this.listLength = list.Count;
			}
			else
			{
				this.listLength = 0;
				this.listValues = null;
			}

			// Each right is a separate flag test, so a field can be readable without being
			// modifiable.
			FieldRights myRights = conn.FieldCache.GetFieldRights(field);
			this.canModify = myRights.HasFlag(FieldRights.Modify);
			this.canModifyOnNew = myRights.HasFlag(FieldRights.ModifyOnNew);
			this.canRead = myRights.HasFlag(FieldRights.Read);
		}
		public void UpdateDefaultDisplayValue(WLConnection conn)
		{
		}

		/// <summary>
		/// Currency goes through the locale's currency formatter with the given code. For General,
		/// Percent, Scientific and Custom, a non-empty pattern takes precedence over the format.
		/// Only an empty pattern on a non-Custom format falls back to the mapped locale format. Any
		/// other format value throws NotImplementedException.
		/// </summary>
		public static string FormatAndLocalizeNumber(WLConnection conn, decimal decimalVal, FieldFormat format, string pattern, string currencyCode)
		{
			Session sess = conn.Session;
			SessionLocale session = sess.GetSessionLocale();

			string thisval = "";
			switch (format)
			{
				case FieldFormat.Currency:
					thisval = session.FormatCurrency(decimalVal, currencyCode);
					break;
				case FieldFormat.General:
				case FieldFormat.Percent:
				case FieldFormat.Scientific:
				case FieldFormat.Custom:
					// Component won't pass 9999 so we were checking we placed it on the pattern
					if ((int)format == (int)FieldFormat.Custom || !string.IsNullOrEmpty(pattern))
					{
						thisval = session.FormatCustom(decimalVal, pattern);
					}
					else
					{
						thisval = session.Format(decimalVal, MetadataUtility.ConvertField_FormatToLocale_Format(format));
					}
					break;
				default:
					throw new NotImplementedException();
			}

			return thisval;
		}
	}
	/// <summary>
	/// Copies only id, name, type and the multi-value and indexing flags, without defaults, rights
	/// or list values.
	/// </summary>
	public class BasicFieldDefinition
	{
		public string name;
		public int id;
		public int fieldtype;
		public bool multivalued;
		public bool isIndexed;

		public BasicFieldDefinition(FieldInfo field)
		{
			this.id = field.Id;
			this.name = field.Name;
			this.multivalued = field.IsMultiValue;
			this.fieldtype = (int)field.FieldType;
			this.isIndexed = field.IsIndexed;
		}
	}
	

	public class FieldFormRuleInfo
	{
        public bool Validate;
        public int[] AncestorFieldIDs;
        /// <summary>
        /// Starts with Validate false and an empty, non-null ancestor array.
        /// </summary>
        public FieldFormRuleInfo()
        {
            this.Validate = false;
            this.AncestorFieldIDs = new int[0];
        }
	}

}
