/*
 * Stores and rebuilds the displayed-column lists for browser, per-folder, search and recycle-bin
 * views from user settings. Each Column is written as a code,width; token, or F"name",width; for
 * user fields. ColumnListing.Parse reads those tokens back and drops any whose code does not
 * decode. Readers first check whether the settings hold migrated XML layouts and take columns from
 * them. Otherwise they parse the legacy token string and then attempt a migration call. When
 * nothing is found or an exception is caught, they fall back to a fixed default list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.Common.Util;
using System.Text.RegularExpressions;

namespace WebLinkControls
{
	/// <summary>
	/// One displayed column. Type decides whether SystemType, RecycleBinType or FieldName
	/// identifies it. The sort fields are set only by the constructors that take sort arguments,
	/// which makeColumnList uses for XML layouts.
	/// </summary>
	public class Column
	{	
		public Column() {}
		public Column(string fieldName, int width)
		{
			Type = ColType.UserDefined;
			FieldName = fieldName;
			Width = width;
			this.UserColType = WebLinkControls.UserColType.TypeString;
		}
		/// <summary>
		/// When sortPriority is null, SortPriority stays 0. IsPrimarySortColumn is therefore true
		/// only for an explicit priority of 1, and SortOrder keeps its default when sortOrder is
		/// null.
		/// </summary>
		public Column(string fieldName, int width, int? sortPriority, ColumnDisplaySortOrderEnum? sortOrder)
		{
			Type = ColType.UserDefined;			
			FieldName = fieldName;			
			Width = width;			
			UserColType = UserColType.TypeString;
            if (sortPriority != null) SortPriority = (int)sortPriority;
            IsPrimarySortColumn = SortPriority == 1;
            if (sortOrder != null) SortOrder = (ColumnDisplaySortOrderEnum)sortOrder; 
		}			
		public Column(SystemColumn colType, int width)
		{
			Type = ColType.System;
			SystemType = colType;
			Width = width;
		}
        public Column(SystemColumn colType, int width, int? sortPriority, ColumnDisplaySortOrderEnum? sortOrder)
        {
            Type = ColType.System;
            SystemType = colType;	
            Width = width;
            if (sortPriority != null)
                SortPriority = (int)sortPriority;
            IsPrimarySortColumn = SortPriority == 1;
            if (sortOrder != null)
                SortOrder = (ColumnDisplaySortOrderEnum)sortOrder;
        }
		public Column(RecycleBinColumn recycCol, int width) 
		{
			Type = ColType.RecycleBin;
			RecycleBinType = recycCol;
			Width = width;
		}
		public Column(Column col) 
		{
			Type = col.Type;
			SystemType = col.SystemType;
			FieldName = col.FieldName;
			Width = col.Width;
			RecycleBinType = col.RecycleBinType;
			this.UserColType = col.UserColType;
		}

        /// <summary>
        /// Two-way table between recycle-bin columns and their letter codes, used by Encode and
        /// Decode. Codes must stay distinct because Decode returns the first match.
        /// </summary>
        private static readonly RBColumnCode[] s_RBCodes = new RBColumnCode[] 
        { 
            new RBColumnCode(RecycleBinColumn.Comment, "C"),
            new RBColumnCode(RecycleBinColumn.DateDeleted, "D"), 
            new RBColumnCode(RecycleBinColumn.DeletedFromVolume, "W"), 
            new RBColumnCode(RecycleBinColumn.SizeOfDeletedEntry, "S"), 
            new RBColumnCode(RecycleBinColumn.DeleteUser, "G"), 
            new RBColumnCode(RecycleBinColumn.DescriptionOfDeletedEntry, "I"),
            new RBColumnCode(RecycleBinColumn.NameOfDeletedEntryy, "N"), 
            new RBColumnCode(RecycleBinColumn.TypeOfDeletedEntry, "H"), 
            new RBColumnCode(RecycleBinColumn.VolumeDeletedFromOnLocalDb, "Y")
        };

        private class ColumnCode
        {
            public string Code;
            public SystemColumn ColType;
            public ColumnCode(SystemColumn type, string code)
            {
                Code = code;
                ColType = type;
            }
        }

        private class RBColumnCode
        {
            public string Code;
            public RecycleBinColumn ColType;
            public RBColumnCode(RecycleBinColumn type, string code)
            {
                Code = code;
                ColType = type;
            }
        }

        /// <summary>
        /// Produces the token Parse reads back. A recycle-bin Comment column of width 100 gives
        /// C,100;, and a user field Title of width 200 gives F"Title",200;. Any other Type throws
        /// ArgumentException.
        /// </summary>
        public override string ToString() 
		{
			switch (Type) 
			{
				case ColType.System:
					return string.Format("{0},{1};", Encode(SystemType), Width);
				case ColType.RecycleBin:
					return string.Format("{0},{1};", Encode(RecycleBinType), Width);
				case ColType.UserDefined:
					return string.Format("F\"{0}\",{1};", FieldName, Width);
				default:
					throw new ArgumentException();
			}
		}

		/// <summary>
		/// Recycle-bin columns fall to the default case and throw ArgumentException.
		/// </summary>
		public object ToSorterObject()
		{
			switch (Type)
			{
				case ColType.System:
					return (int)SystemType;
				case ColType.UserDefined:
					return FieldName;
				default:
					throw new ArgumentException();
			}
		}

		/// <summary>
		/// Keeps the text before the first comma of ToString, so a Comment column gives C and a
		/// user field Title gives F"Title".
		/// </summary>
		public string GetColEncoding() 
		{
			string [] parts = ToString().Split(",".ToCharArray());
			if (parts.Length >= 2) 
			{
				return parts[0];
			} 
			return string.Empty;
		}
		
		/// <summary>
		/// Enum.Parse accepts a member name or numeric text and is case-sensitive here. Null, empty
		/// or unknown input throws, and that becomes defaultCol.
		/// </summary>
		public static SystemColumn SystemColumnFromString(string strCol, SystemColumn defaultCol) 
		{
			try 
			{			
				SystemColumn sc = (SystemColumn)Enum.Parse(typeof(SystemColumn), strCol);
				return sc;
			}
			catch(Exception)
			{
				return defaultCol;
			}
		}
		
		/// <summary>
		/// A column with no entry in ColumnDefs.AllColumnsUntranslated throws ArgumentException,
		/// and so does ToString for that column.
		/// </summary>
		internal static string Encode(SystemColumn type) 
		{
			foreach (ColumnDef c in ColumnDefs.AllColumnsUntranslated) 
			{
				if (type == c.Type)
					return c.Code;
			}
			throw new ArgumentException();
		}
		
		internal static string Encode(RecycleBinColumn type) 
		{	
			foreach (RBColumnCode c in s_RBCodes)
			{
				if (c.ColType == type)
					return c.Code;
			}
			throw new ArgumentException();
		}
		
		/// <summary>
		/// On failure ct is left as SystemColumn.Size, so callers must check the return value.
		/// Matching is an exact, case-sensitive comparison.
		/// </summary>
		internal static bool Decode(string s, out SystemColumn ct) 
		{
			ct = SystemColumn.Size;
			if (string.IsNullOrEmpty(s)) 
				return false;
			
			foreach (ColumnDef c in ColumnDefs.AllColumnsUntranslated) 
			{
				if (s.Equals(c.Code)) 
				{
					ct = c.Type;
					return true;
				}
			}
			return false;
		}
		
		internal static bool Decode(string s, out RecycleBinColumn ct) 
		{	
			ct = RecycleBinColumn.NameOfDeletedEntryy;
			if (string.IsNullOrEmpty(s)) 
				return false;
	
			foreach (RBColumnCode c in s_RBCodes) 
			{
				if (s.Equals(c.Code)) 
				{
					ct = c.ColType;
					return true;
				}
			}
			return false;
		}

		public ColType Type;
		public UserColType UserColType;
		public SystemColumn SystemType;
		public RecycleBinColumn RecycleBinType;
		public string FieldName;
		public int Width;
		public bool IsPrimarySortColumn;
		public int SortPriority;
		public ColumnDisplaySortOrderEnum SortOrder;
	}

	public abstract class ColumnListing
	{
		protected const int DefaultWidth = 0;
		private static readonly SystemColumn[] DefaultColumns = new SystemColumn[]
			{
				SystemColumn.EntryName,
				SystemColumn.EntryType,
				SystemColumn.CreateDate,
				SystemColumn.LastModified
			};
		
		protected abstract string KeyName { get; }

		public virtual List<Column> GetDefaultList()
		{
			List<Column> colList = new List<Column>();
			foreach (SystemColumn c in DefaultColumns)
			{
				colList.Add(new Column(c, DefaultWidth));
			}
			return colList;
		}
		
		/// <summary>
		/// An empty sequence is stored as an empty string, which the readers treat as unset and
		/// answer with the default list.
		/// </summary>
		public void SetColumnListing(UserSettings settings, IEnumerable<Column> cols) 
		{
			settings[KeyName] = ToString(cols);
		}
		
		public static string ToString(IEnumerable<Column> cols) 
		{
			StringBuilder s = new StringBuilder();
			foreach (Column col in cols) 
			{
				s.Append(col.ToString());
			}
			return s.ToString();
		}

		/// <summary>
		/// With uniqueFolderColumns false, only KeyName is read, and an empty or failing value
		/// returns the defaults at once. Otherwise the walk goes up from folder, trying
		/// [SETTINGS]ColumnDisplay plus each Id until Id 1. It then tries [SETTINGS]ColumnDisplay1,
		/// then the plain [SETTINGS]ColumnDisplay, then the defaults. A non-empty value with no
		/// valid tokens returns an empty list rather than falling through.
		/// </summary>
		public virtual List<Column> GetUnmigratedColumnListing(UserSettings settings, FolderInfo folder, bool uniqueFolderColumns) 
		{
			if ( !uniqueFolderColumns )
			{
				try 
				{
					string value = settings[KeyName];
					if (!string.IsNullOrEmpty(value)) 
					{
						return Parse(value, false);
					}
				}
				catch(Exception) {}
				return GetDefaultList();
			}
			else
				while ( folder.Id != 1 ) 
				{
					try
					{
						string keyName = "[SETTINGS]ColumnDisplay" + folder.Id;
						string value = settings[keyName];
	
						if (!string.IsNullOrEmpty(value)) 
						{
							return Parse(value, false);
						}
					}
					catch(Exception){}
					// This call is outside the try, so its exceptions leave the method. The loop
					// ends only when the chain reaches Id 1.
					folder = folder.GetParentFolder();
				}

			try
			{
				string value = settings["[SETTINGS]ColumnDisplay1"];
				if ( !string.IsNullOrEmpty(value) ) 
				{
					return Parse(value, false);
				}
			}
			catch(Exception) {}

			string old = settings["[SETTINGS]ColumnDisplay"];
			if (!string.IsNullOrEmpty(old)) 
			{
				return Parse(old, false);
			}
			return GetDefaultList();
		}
		
		/// <summary>
		/// A token is a code of one or two word characters, or F"...", followed by a comma, digits
		/// and a semicolon. Text between matches is skipped. With isRecycle true,
		/// C,100;F"Title",200; gives a Comment column of width 100 and a user column Title of width
		/// 200. Unknown codes are dropped, and a width beyond int range makes int.Parse throw.
		/// </summary>
		internal static List<Column> Parse(string s, bool isRecycle)
		{
			List<Column> colList = new List<Column>();
			Regex r = new Regex("(?<1>F\".+?\"|\\w{1,2}?),(?<2>\\d+);");
			for (Match m = r.Match(s); m.Success; m = m.NextMatch() ) 
			{
				int colw = int.Parse(m.Groups[2].Value);
				string colcode = m.Groups[1].Value;
				if (colcode.StartsWith("F\"")) 
				{
					// Strips the leading F" and the trailing quote: F"Title" has length 8, so
					// Substring(2, 5) yields Title.
					Column col = new Column(colcode.Substring(2, colcode.Length - 3), colw);
					colList.Add(col);
				} 
				else 
				{
					SystemColumn sysCol;
					RecycleBinColumn rbCol;
					if (!isRecycle)
					{
						if (Column.Decode(colcode, out sysCol)) 
						{
							Column col = new Column(sysCol, colw);
							colList.Add(col);
						}
					} 
					else if (isRecycle && Column.Decode(colcode, out rbCol)) 
					{
						Column col = new Column(rbCol, colw);
						colList.Add(col);
					}
				}
			}
			return colList;
		}

		/// <summary>
		/// System codes are tried first. An entry whose code does not decode becomes a user column
		/// if it has a field name and is dropped otherwise.
		/// </summary>
		protected List<Column> makeColumnList(List<XmlSingleColumnInfo> columns)
		{
			List<Column> colList = new List<Column>();
			foreach (XmlSingleColumnInfo column in columns)
			{
				SystemColumn sysCol;
				if (Column.Decode(column.SystemColumnCode, out sysCol))
				{
					Column col = new Column(sysCol, column.Width, column.SortPriority, column.SortOrder);
					colList.Add(col);
				}
				else
				{
					if (!string.IsNullOrEmpty(column.FieldName))
					{
						Column col = new Column(column.FieldName, column.Width, column.SortPriority, column.SortOrder); 
						colList.Add(col);
					}
				}
			}
			return colList;
		}
	}

	public class BrowserColumnListing : ColumnListing
	{
		protected override string KeyName
		{
			get { return "[SETTINGS]ColumnDisplay"; }
		}

		/// <summary>
		/// Settings count as migrated when HasMigrated is set or XML data is present. The legacy
		/// string is read before MigrateColumnDisplay runs, so the result reflects the settings as
		/// they were, and errors from that call are ignored.
		/// </summary>
		public List<Column> GetBrowserColumnListing(UserSettings settings, FolderInfo folder)
		{
			try
			{
				const string uniqueXmlKey = "[XmlColumnDisplay]";
				bool uniqueFolderColumns = UserSettings.GetBooleanValue(settings["[SETTINGS]UniqueFolderColumns"], false);
				string xml = settings[uniqueXmlKey + "Data"]; // Looking for the XML saved from the new columns (in RAC8)
				bool hasMigratedToNewColumns = UserSettings.GetBooleanValue(settings[uniqueXmlKey + "HasMigrated"], false) || !string.IsNullOrEmpty(xml);
				
				if ( hasMigratedToNewColumns )
					return GetMigratedBrowserColumnListing(xml, folder, uniqueFolderColumns);
				else 
				{
					List<Column> result = GetUnmigratedColumnListing(settings, folder, uniqueFolderColumns);
					try
					{
						ColumnHelpers.MigrateColumnDisplay(settings);
					}
					catch (Exception e) {}
					return result;
				}
			}
			catch (Exception e) 
			{ 
				return GetDefaultList();
			} // do nothing; return default list
		}

		/// <summary>
		/// Looks first for the nearest folder with its own layout, walking up while Id is above 1
		/// and stopping once the parent is folder 1. Next come folder 1's layout, the all-folders
		/// layout and then the defaults. A lookup error on one folder is swallowed and the walk
		/// continues. FromUserAttributeString runs outside the try, so its exceptions reach
		/// GetBrowserColumnListing's catch.
		/// </summary>
		protected List<Column> GetMigratedBrowserColumnListing(string xml, FolderInfo folder, bool uniqueFolderColumns)
		{
			XmlAllColumnDisplays allLayouts = XmlAllColumnDisplays.FromUserAttributeString(xml);
			try
			{
				// Check if there are folder-specific columns
				if ( uniqueFolderColumns )
				{
					while ( folder.Id > 1 )
					{
						try 
						{
							XmlUniqueFolderLayout folderLayout = allLayouts.Folders.Find(x => x.FolderID == folder.Id) ?? null;
							if ( folderLayout != null )
							{
								return makeColumnList(folderLayout.Columns);
							}
						}
						catch (Exception e) {}
						if ( folder.ParentId == 1 )
							break;
						folder = folder.GetParentFolder();
					}

					try 
					{
						// Could not find in most recently traversed folder, go to ColumnDisplay1
						XmlUniqueFolderLayout folder1Layout = allLayouts.Folders.Find(x => x.FolderID == 1) ?? null;
						if (folder1Layout != null)
						{
							return makeColumnList(folder1Layout.Columns);
						}
					}
					catch (Exception e ) {}
				}

				// Not using unique columns or could not find folder unique columns in folder hierarchy or ColumnDisplay1
				XmlAllFoldersLayout layout = allLayouts.AllFolders;
				if (layout != null)
				{
					return makeColumnList(layout.Columns);
				}
			}
			catch (Exception e ) {}

			return GetDefaultList();
		}
	}

	/// <summary>
	/// KeyName appends the folder Id, so folder 42 uses [SETTINGS]ColumnDisplay42, the same key the
	/// unmigrated folder walk probes.
	/// </summary>
	public class FolderColumnListing : BrowserColumnListing
	{
		private int m_folderId;
		public FolderColumnListing(int folderid)
		{
			m_folderId = folderid;
		}

		protected override string KeyName
		{
			get
			{
				return base.KeyName + m_folderId;
			}
		}
	}

	public class SearchColumnListing : ColumnListing
	{
		protected override string KeyName
		{
			get { return "[SETTINGS]ColumnDisplaySearch"; }
		}
		
		/// <summary>
		/// Uses the same migration test as the browser listing but no folder lookup. The legacy
		/// string is parsed before MigrateColumnDisplay is attempted.
		/// </summary>
		public virtual List<Column> GetSearchColumnListing(UserSettings settings) 
		{
			try
			{
				const string uniqueXmlKey = "[XmlColumnDisplay]";
				string xml = settings[uniqueXmlKey + "Data"]; // Looking for the XML saved from the new columns (in RAC8)
				bool hasMigratedToNewColumns = UserSettings.GetBooleanValue(settings[uniqueXmlKey + "HasMigrated"], false) || !string.IsNullOrEmpty(xml);
				
				if ( hasMigratedToNewColumns )
					return GetMigratedSearchColumns(xml);
				else if ( string.IsNullOrEmpty(settings[KeyName]) )
					return GetDefaultList();
				else 
				{
						List<Column> result = ColumnListing.Parse(settings[KeyName], false);
						try
						{
							ColumnHelpers.MigrateColumnDisplay(settings);
						}
						catch (Exception e) {}
						return result;
				}
			}
			catch (Exception e) { return GetDefaultList(); } // do nothing; return default list
		}

		/// <summary>
		/// Prefers the search layout, then the all-folders layout, then the defaults.
		/// </summary>
		protected List<Column> GetMigratedSearchColumns(string xml)
		{
			XmlAllColumnDisplays allLayouts = XmlAllColumnDisplays.FromUserAttributeString(xml);


			try
			{
				XmlSearchLayout layout = allLayouts.Search;
				if (layout != null)
				{
					return makeColumnList(layout.Columns);
				}
				
				XmlAllFoldersLayout allFoldersLayout = allLayouts.AllFolders;
				if (allFoldersLayout != null)
				{
					return makeColumnList(allFoldersLayout.Columns);
				}
			}
			catch (Exception e) {}

			return GetDefaultList();
		}
	}

	public class RecycleBinColumnListing : ColumnListing
	{
		private static readonly RecycleBinColumn[] DefaultColumns = new RecycleBinColumn[]
		{ 
			RecycleBinColumn.TypeOfDeletedEntry,
			RecycleBinColumn.VolumeDeletedFromOnLocalDb,
			RecycleBinColumn.Comment,
			RecycleBinColumn.DateDeleted,
			RecycleBinColumn.DeletedFromVolume
		};
		
		protected override string KeyName
		{
			get { return "[SETTINGS]ColumnDisplayRecycleBin"; }
		}

		/// <summary>
		/// Replaces the system-column defaults with recycle-bin columns at width 0, which encode
		/// through s_RBCodes instead of ColumnDefs.
		/// </summary>
		public override List<Column> GetDefaultList()
		{
			List<Column> colList = new List<Column>();
			foreach (RecycleBinColumn rbColType in DefaultColumns)
			{
				colList.Add(new Column(rbColType, DefaultWidth));
			}
			return colList;
		}
	}
}
