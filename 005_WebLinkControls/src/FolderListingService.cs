/*
 * Serves the web client's folder browser through methods marked WLWebMethod, each of which finds a
 * repository connection by name and returns plain data objects: paged folder listings, a column
 * catalog, entry metadata, breadcrumbs and per-user settings. GetFolderListing opens a fresh
 * listing, builds the column descriptors and row data, and stores the open listing and its columns
 * on the connection's ActiveFolderListing under ActiveFolderListingLock. GetFolderListing2 reads
 * further pages from that stored listing when asked, and otherwise calls GetFolderListing and
 * stores the result. Both turn rows into ListingRow objects with the same helpers for sizes, time
 * zones, localized names, multi-value fields and icons, while metadata values are HTML-encoded
 * with URLs turned into links.
 */
using Obnevio.RepositoryAccess;
using System.Collections;
using System.Web;
using System;
using System.Web.SessionState;
using System.Web.Security;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using Obnevio.WebAccess.Common.Util;
using WebLinkControls.HttpHandlers;
using WLConfigUtility;
using System.Web.Configuration;
using WebLinkControls.Media;
using WebLinkCommon;
using Obnevio.RepositoryAccess.Common;
using System.Text.RegularExpressions;

namespace WebLinkControls
{
	/// <summary>
	/// An HTTP handler whose public WLWebMethod methods are called by client script. Each instance
	/// holds its own loaded string table.
	/// </summary>
	class FolderListingService : BaseIHttpHandlerClass
	{
		/// <summary>
		/// The string table that supplies localized column names and section headers for
		/// GetFolderListing and GetColumnInfo.
		/// </summary>
		private Internationalizer strings = new Internationalizer();

		public FolderListingService()
		{
			// Strings are loaded once when the handler is built, before any method can call
			// GetString on them.
			strings.LoadStrings();
		}

		/// <summary>
		/// Returns rows start to end of a folder. When getNewListing is false and the connection
		/// holds an open listing, the page is read from that listing under its lock, reusing the
		/// stored column types. When there is no stored listing, or getNewListing is true, the call
		/// goes to GetFolderListing and the result is written back to ActiveFolderListing. Start is
		/// zero-based and end is exclusive: start 0 and end 50 asks the listing for 50 rows
		/// beginning at row 1.
		/// </summary>
		[WLWebMethod]
		public FolderListingInfo GetFolderListing2(string repoName, int folderId, bool getNewListing, int start, int end, string sortColumn, bool sortAscending)
		{
			//fliter the default folder id got from the client side ajax call, because we cannot send any in the control property.
			if (folderId <= 0)
			{
				// Client calls that carry no folder id arrive with zero or less, and they get
				// folder 1 instead.
				folderId = 1;
			}


			FolderListingInfo fli = new FolderListingInfo();

			WLConnection conn = GetConnection(repoName);
			// With no connection, the method returns at once with failed set and errMsg
			// "ConnectionError", and it touches neither the stored listing nor the lock.
			if (conn == null)
			{
				fli.errMsg = "ConnectionError";
				fli.failed = true;
				return fli;
			}

			FolderListing folderListingObject = null;
			// Media streaming stays enabled when the setting cannot be read, because the exception
			// is swallowed and the default of true is kept.
			bool mediaStreamingEnabled = true;
			try
			{
				mediaStreamingEnabled = GlobalUserSettings.GetAllowMediaStreaming(HttpContext.Current.Request);
			}
			catch (Exception) { }

			// The stored listing is used only when the client asks for it. Otherwise
			// folderListingObject stays null and the fallback below builds a new listing.
			if (!getNewListing)
			{
				ActiveFolderListingObject activeFolderListing = conn.ActiveFolderListing.CurrentListingObject;
				using (new Web.Util.LockWrapper(conn.ActiveFolderListingLock))
				{
					fli.colTypes = activeFolderListing.ColTypes;
					fli.entryType = activeFolderListing.EntryType;
					fli.folderId = activeFolderListing.FolderListingID;
					fli.name = activeFolderListing.Name;
					fli.path = activeFolderListing.Path;
					fli.parentId = activeFolderListing.ParentId;
					fli.totalEntries = activeFolderListing.TotalEntries;
					// showColumnPicker comes from the virtual directory's ShowBrowseLink setting
					// and is true when that setting cannot be read.
					fli.showColumnPicker = getVdirSettings(repoName);
					fli.sortAscending = sortAscending;
					fli.sortColumn = sortColumn;
					// Listing is null when nothing has been stored yet. The null check below then
					// skips row building, and the fallback after the lock block takes over.
					folderListingObject = activeFolderListing.Listing;
					if (folderListingObject != null)
					{
						List<ListingRow> listingRowsList = new List<ListingRow>();
						// GetRowsData takes a one-based first row and a count, so start + 1 and
						// end - start turn the zero-based range into that form.
						EntryListingRow[] listingRows = folderListingObject.GetRowsData(start + 1, end - start);
						// row is the zero-based position of the current row in the whole listing,
						// and every GetDatum call adds one to it. With start 20, the first row
						// read here is row 21 of the listing.
						int row = start;
						foreach (EntryListingRow elr in listingRows)
						{
							ListingRow lr = new ListingRow();
							lr.name = elr.GetDatumAsString(SystemColumn.Name);
							// The Id column is parsed as an integer. A value that does not parse
							// throws, and this method has no handler for that.
							lr.entryId = int.Parse(elr.GetDatumAsString(SystemColumn.Id));
							lr.type = (int)folderListingObject.GetDatum(row + 1, SystemColumn.EntryType);
							lr.extension = elr.GetDatumAsString(SystemColumn.Extension);
							string flags = elr.GetDatumAsString(SystemColumn.LinkTo);
							// The data array has one slot per stored column, so slot i always
							// lines up with colTypes[i].
							lr.data = new object[(fli.colTypes.Length)];
							object entryFlags = folderListingObject.GetDatum(row + 1, SystemColumn.Flags);
							object linkTo = folderListingObject.GetDatum(row + 1, SystemColumn.LinkTo);
							object entryId = folderListingObject.GetDatum(row + 1, SystemColumn.Id);
							object templateIdDatum = folderListingObject.GetDatum(row + 1, SystemColumn.TemplateId);
							// -1 marks "no template". getTemplateColor returns 0 for a template
							// that has no colour.
							int templateColor = -1;
							if (templateIdDatum != null)
							{
								int templateId = Convert.ToInt32(templateIdDatum);
								templateColor = getTemplateColor(conn, templateId);
							}
							lr.isEdoc = false;
							// The ElectronicDocument bit of the entry flags decides whether the
							// row is an electronic document and may get a media URL.
							if (((int)entryFlags & (int)EntryFlags.ElectronicDocument) != 0)
							{
								lr.isEdoc = true;
								if (mediaStreamingEnabled)
								{
									lr.mediaMimeType = MediaHelper.GetMediaMimeType(lr.extension);
									if (!string.IsNullOrEmpty(lr.mediaMimeType))
									{
										// A media URL is built only when the extension maps to a
										// media MIME type. The Ticks value makes the query string
										// differ on each call, and DbOrRepoParam adds the
										// repository parameter.
										lr.mediaHandlerUrl = string.Format("mediahandler.ashx?id={0}&t={1}&{2}", entryId, DateTime.Now.Ticks, conn.DbOrRepoParam);
									}
								}
							}
							// One list slot per column. Slots are filled only for multi-value
							// field columns whose display text is not empty.
							lr.multiValueFields = new List<string>[fli.colTypes.Length];
							for (int i = 0; i < fli.colTypes.Length; i++)
							{
								// ATTRIBUTE columns are system columns and are read by position i
								// + 1. This depends on GetFolderListing having added the columns
								// to the listing settings in the same order as colTypes.
								if (fli.colTypes[i] != null && fli.colTypes[i].type == (int)ListingColumn.columnType.ATTRIBUTE)
								{
									lr.data[i] = folderListingObject.GetDatum(row + 1, i + 1);
									if (fli.colTypes[i] != null && lr.data[i] != null)
									{
										//change file size format on data retrieval
										if (fli.colTypes[i].name.Equals(SystemColumn.TemplateName.ToString()))
										{
											// Template names are swapped for their localized
											// display name when one exists for the current
											// culture. Otherwise the raw name stays.
											string documentSizeDisplay = lr.data[i].ToString();
											string displayName = GetDisplayName(documentSizeDisplay, conn, conn.GetTemplateProperties(conn));
											if (displayName != null)
											{
												lr.data[i] = displayName;
											}
										}
										else if (fli.colTypes[i].name.Equals(SystemColumn.DocPhysSize.ToString()) || fli.colTypes[i].name.Equals(SystemColumn.DocumentSize.ToString()))
										{
											// The size datum is unboxed as a long and turned into
											// text such as "1.50 KB".
											lr.data[i] = CalculateDocSizeDisplay((long)lr.data[i]);
										}
									}
									object datum = lr.data[i];
									if (datum != null && datum is DateTime)
									{
										DateTime dt = ((DateTime)datum);
										// Only CreationDate and LastModified are shifted into the
										// user's time zone. Other date columns are formatted as
										// stored.
										if (fli.colTypes[i].name == string.Format("{0}", SystemColumn.CreationDate) || fli.colTypes[i].name == string.Format("{0}", SystemColumn.LastModified))
										{
											dt = ConvertDateTimeToUserTimeZone(conn, dt);
										}
										// Every date column ends up as a string formatted with the
										// current culture and the DateTime format string.
										lr.data[i] = string.Format(CultureInfo.CurrentCulture, Util.FieldValueHelper.GetDateTimeFormatString(FieldType.DateTime), dt);
									}
								}
								else if (fli.colTypes[i] != null)
								{
									// Field columns are keyed "f_" plus the field name. Removing
									// the first two characters gives back the field name that the
									// listing uses. Names of two characters or fewer are used as
									// they are.
									string colType = fli.colTypes[i].name;
									if (!string.IsNullOrEmpty(colType) && colType.Length > 2)
									{
										colType = fli.colTypes[i].name.Substring(2);
									}

									// The field value is read by field name, not by position,
									// because field columns are looked up by name in the listing.
									lr.data[i] = folderListingObject.GetDatum(row + 1, colType); //get rid of the "f_"

									bool isMultiValue = false;
									try
									{
										// If the field lookup or formatting fails, the exception
										// is logged at Trace level and the raw datum stays in the
										// slot.
										FieldInfo fieldInfo = conn.FieldCache.RetrieveTemplateField(conn.Session, colType);
										isMultiValue = fieldInfo.IsMultiValue;
										object fieldData = lr.data[i];
										// Dates in a Custom-format field use the listing's own
										// string form instead of the common formatter.
										if (fieldData != null && fieldData is DateTime && fieldInfo.Format == FieldFormat.Custom)
										{
											lr.data[i] = elr.GetDatumAsString(colType);
										}
										else
										{
											string datumToDisplay = Util.FieldValueHelper.GetFieldAsString(fieldInfo, fieldData, false);
											lr.data[i] = datumToDisplay;
											if (isMultiValue && !string.IsNullOrEmpty(datumToDisplay))
											{
												// Multi-value fields also get their list of values,
												// and the column text may get a group marker.
												PopulateMultiValueFieldListingRow(lr, row, i, fieldInfo, fieldData, folderListingObject, templateIdDatum, conn);
											}
										}
									}
									catch (Exception ex)
									{
										Logger.WriteLogEntry(ex, WLLogLevel.Trace);
									}
								}

							}
							// The icon is chosen after all columns are filled. lr is passed by ref
							// so setIcon writes iconClass and pathToImage into this row.
							setIcon(entryFlags, linkTo, entryId, ref lr, templateColor, templateIdDatum);
							listingRowsList.Add(lr);
							row++;
						}
						fli.results = listingRowsList.ToArray();
					}
				}
			}
			// This runs both when a new listing was asked for and when no listing was stored. In
			// either case the full build below replaces fli.
			if (folderListingObject == null)
			{
				// GetFolderListing already stores the listing and its columns. The block below
				// adds the folder details and the rows of this page to the stored state, but only
				// when the build succeeded.
				fli = GetFolderListing(repoName, folderId, sortColumn, sortAscending, start, end);
				if (!fli.failed)
				{
					using (new Web.Util.LockWrapper(conn.ActiveFolderListingLock))
					{
						conn.ActiveFolderListing.ColTypes = fli.colTypes;
						conn.ActiveFolderListing.FolderID = fli.folderId;
						conn.ActiveFolderListing.Name = fli.name;
						conn.ActiveFolderListing.EntryType = fli.entryType;
						conn.ActiveFolderListing.Path = fli.path;
						conn.ActiveFolderListing.ParentId = fli.parentId;
						conn.ActiveFolderListing.TotalEntries = fli.totalEntries;
						conn.ActiveFolderListing.Rows = fli.results;
					}
				}
			}
			return fli;
		}

		/// <summary>
		/// Returns the Id of every row in the folder's listing, in listing order, not just one
		/// page. It reuses the stored listing when that listing belongs to the same folder, and
		/// otherwise opens a new one sorted by sortColumn.
		/// </summary>
		[WLWebMethod]
		public string[] GetFolderListingIds(string repoName, int folderId, string sortColumn, bool sortAscending)
		{

			var ids = new List<string>();

			bool getNewList = false;
			FolderListing list = null;
			WLConnection conn = GetConnection(repoName);

			ActiveFolderListingObject fListing = null;
			if ((conn.ActiveSearchListing != null) && (conn.ActiveSearchListing.CurrentListingObject != null))
			{
				fListing = conn.ActiveFolderListing.CurrentListingObject;
			}

			// A new listing is opened whenever no stored listing was picked up or the stored one
			// belongs to another folder.
			if ((fListing == null) || (fListing.FolderListingID != folderId))
			{
				getNewList = true;
			}
			if (getNewList)
			{
				// The new listing is opened with sort settings only. No display columns are added,
				// since only the Id of each row is read.
				FolderInfo f = Folder.GetFolderInfo(folderId, conn.Session);
				EntryListingSettings settings = new EntryListingSettings();
				if (!string.IsNullOrEmpty(sortColumn))
				{
					try
					{
						// Enum.Parse throws for any name that is not a SystemColumn. That sends
						// field columns, which are keyed "f_" plus the name, to the handler below.
						SystemColumn colSortBy = (SystemColumn)Enum.Parse(typeof(SystemColumn), sortColumn);
						settings.SetSortColumn(colSortBy, sortAscending ? SortDirection.Ascending : SortDirection.Descending);
					}
					catch
					{
						// The sort key falls back to a field name by dropping the two-character
						// prefix. "f_Amount" sorts by the field Amount.
						sortColumn = sortColumn.Substring(2); // get rid of the "f_"
						settings.SetSortColumn(sortColumn, sortAscending ? SortDirection.Ascending : SortDirection.Descending);
					}
				}
				list = f.OpenFolderListing(settings);
			}
			else
			{
				list = fListing.Listing;
			}
			// The listing is enumerated under the same lock that guards the stored listing.
			using (new Web.Util.LockWrapper(conn.ActiveFolderListingLock))
			{
				foreach (EntryListingRow elr in list)
				{
					ids.Add(elr.GetDatumAsString(SystemColumn.Id));
				}
			}
			return ids.ToArray();
		}
		/// <summary>
		/// Copies the rows from start up to end, end not included, when end is inside the array.
		/// Otherwise it copies from start to the end of the array, and starts at 0 when start is
		/// past the end. With 10 rows: start 3 and end 6 gives rows 3, 4 and 5; start 8 and end 12
		/// gives rows 8 and 9; start 12 and end 15 gives all 10 rows.
		/// </summary>
		public static ListingRow[] ListingRowSlice(ListingRow[] lr, int start, int end)
		{
			int length = end - start;
			// This branch runs only when end is strictly below the length, so every index read
			// stays inside the array.
			if (end < lr.Length)
			{
				ListingRow[] bounds = new ListingRow[end - start];
				for (int i = 0; i < length; i++)
				{
					bounds[i] = lr[start];
					start++;
				}
				return (bounds);
			}
			// A start past the end resets to 0, so the whole array is returned. A start exactly
			// equal to the length gives an empty array.
			if (start > lr.Length)
			{
				start = 0;
			}
			int boundsIndex = 0;
			ListingRow[] listingRows = new ListingRow[(lr.Length - start)];
			for (int k = start; k < lr.Length; k++)
			{
				listingRows[boundsIndex] = lr[k];
				boundsIndex++;
			}
			return (listingRows);
		}

		/// <summary>
		/// Builds a folder listing from scratch. It reads the folder's details, works out the sort
		/// order and the visible and hidden columns, opens the listing, stores it on the connection
		/// for GetFolderListing2, and converts rows start to end. Any exception in that work sets
		/// failed and puts the exception message, or a generic text, in errMsg instead of throwing.
		/// </summary>
		[WLWebMethod]
		public FolderListingInfo GetFolderListing(string repoName, int folderId, string sortColumn, bool sortAscending, int start, int end)
		{
			//fliter the default folder id got from the client side ajax call, because we cannot send any in the control property.
			if (folderId <= 0)
			{
				folderId = 1;
			}

			FolderListingInfo fli = new FolderListingInfo();
			// folderId is set before the try, so even a failed result tells the client which
			// folder was asked for.
			fli.folderId = folderId;
			bool mediaStreamingEnabled = true;
			try
			{
				mediaStreamingEnabled = GlobalUserSettings.GetAllowMediaStreaming(HttpContext.Current.Request);
			}
			catch (Exception) { }
			// Everything from here on runs inside one handler. A missing connection or an unknown
			// folder ends as a failed result rather than an exception for the caller.
			try
			{
				WLConnection conn = GetConnection(repoName);
				fli.showColumnPicker = getVdirSettings(repoName);
				FolderInfo f = Folder.GetFolderInfo(folderId, conn.Session);
				fli.entryType = (int)f.EntryType;
				fli.name = f.Name;
				// The top folder, id 1, is shown with the connection's name. In cloud mode the
				// repository's "DisplayName" option replaces it when that option is not empty.
				if (folderId == 1)
				{
					fli.name = conn.Name;
					if (WLConnectionManager.CloudMode)
					{
						string repoDisplayName = RepositoryOptions.GetOption("DisplayName", conn.Session);
						if (!string.IsNullOrEmpty(repoDisplayName))
						{
							fli.name = repoDisplayName;
						}
					}
				}
				// A path that cannot be read leaves fli.path unset while the listing still loads.
				try
				{
					fli.path = f.Path;
				}
				catch (Exception) { }
				EntryListingSettings settings = new EntryListingSettings();
				UserSettings userSettings = conn.SettingsCache.GetUserSettings(conn);
				// Rows are grouped by entry type unless the user setting turns this off. When the
				// setting is missing, grouping stays on.
				settings.GroupByEntryType = UserSettings.GetBooleanValue(userSettings["[SETTINGS]ColumnGroupedByFoldersAndDocuments"], true);

				object sortColumnObject;
				Obnevio.WebAccess.Common.Util.ColumnDisplaySortOrderEnum displaySortOrder;
				// Reads the user's saved "BrowseColumns" choice for this folder, along with its
				// saved sort column and direction.
				ArrayList selectedColumns = ColumnSelect8.
					GetSelectedColumns(
					conn,
					"BrowseColumns",
					f,
					out sortColumnObject,
					out displaySortOrder);
				// A sort column sent by the client wins. The saved one is used only when none was
				// sent: a saved field name becomes "f_" plus the name, and the saved direction
				// counts as ascending when it is A or Unspecified.
				if (string.IsNullOrEmpty(sortColumn) && sortColumnObject != null)
				{
					sortColumn = sortColumnObject is string ? "f_" + sortColumnObject : sortColumnObject.ToString();
					sortAscending = displaySortOrder == Obnevio.WebAccess.Common.Util.ColumnDisplaySortOrderEnum.A ||
						displaySortOrder == Obnevio.WebAccess.Common.Util.ColumnDisplaySortOrderEnum.Unspecified;
				}
				// A SystemColumn name sorts by that column. Any other name is treated as "f_" plus
				// a field name, and the prefix is removed before sorting.
				if (!string.IsNullOrEmpty(sortColumn))
				{
					try
					{
						SystemColumn colSortBy = (SystemColumn)Enum.Parse(typeof(SystemColumn), sortColumn);
						if (sortAscending)
						{
							settings.SetSortColumn(colSortBy, Obnevio.RepositoryAccess.SortDirection.Ascending);
						}
						else
						{
							settings.SetSortColumn(colSortBy, Obnevio.RepositoryAccess.SortDirection.Descending);
						}
					}
					catch
					{
						string colSortBy = sortColumn;
						colSortBy = colSortBy.Substring(2); // get rid of the "f_"
						if (sortAscending)
						{
							settings.SetSortColumn(colSortBy, Obnevio.RepositoryAccess.SortDirection.Ascending);
						}
						else
						{
							settings.SetSortColumn(colSortBy, Obnevio.RepositoryAccess.SortDirection.Descending);
						}
					}
				}
				fli.sortColumn = sortColumn;
				fli.sortAscending = sortAscending;

				// The listing always starts with the Name column. If the user picked Name, only
				// its saved width is taken, so Name never appears twice and always sits at index
				// 0.
				ArrayList neededColumns = new ArrayList(new ColumnSelect8.SelectedColumn[]
				{
					new ColumnSelect8.SelectedColumn() { type = SystemColumn.Name }
				});
				// These are the system columns that row building and setIcon read by name. The
				// ones the user did not pick are added after the user's columns.
				ArrayList neededColumns2 = new ArrayList(new object[]
				{
					SystemColumn.Name,
					SystemColumn.Id,
					SystemColumn.TemplateId,
					SystemColumn.EntryType,
					SystemColumn.LinkTo,
					SystemColumn.LinkType,
					SystemColumn.Extension,
					SystemColumn.Flags,
					SystemColumn.CreationDate,
					SystemColumn.LastModified
				});

				// neededList names the columns that exist only for internal use. Each one the user
				// also picked is removed from the list so it stays visible, and the ones left are
				// marked hidden further down.
				List<string> neededList = new List<string>() { "EntryType", "LinkTo", "LinkType", "TemplateId", "Id", "Extension", "Flags", "CreationDate", "LastModified" };

				// first column should only be item name
				foreach (ColumnSelect8.SelectedColumn sc in selectedColumns)
				{
					// sc.type holds either a SystemColumn value or a field name string, and the
					// runtime type tells them apart.
					if (sc.type.GetType() == typeof(SystemColumn) && (SystemColumn)sc.type == SystemColumn.Name)
					{
						(neededColumns[0] as ColumnSelect8.SelectedColumn).width = sc.width;
					}
					else
					{
						neededColumns.Add(sc);
						if (neededList.Contains(sc.type.ToString()))
						{
							neededList.Remove(sc.type.ToString());
						}
					}
				}


				// Add other entries that are needed 
				IEnumerable<object> differenceQuery = neededColumns2.ToArray().Except(neededColumns.ToArray().Select(x => (x as ColumnSelect8.SelectedColumn).type));
				// Except compares the boxed values with Equals, so a system column the user
				// already picked is not added again. If the user picked Name and Path, the list
				// becomes Name, Path, then Id, TemplateId, EntryType, LinkTo, LinkType, Extension,
				// Flags, CreationDate and LastModified.
				foreach (object col in differenceQuery)
				{
					neededColumns.Add(new ColumnSelect8.SelectedColumn() { type = col });
				}

				List<ListingColumn> lc = new List<ListingColumn>();
				// Columns are added to the listing settings in this loop's order, and colTypes is
				// built in the same order. That matching order is what lets row building read
				// system columns by position i + 1.
				foreach (ColumnSelect8.SelectedColumn sc in neededColumns)
				{
					bool isMultiValue = false;
					int colType = (int)ListingColumn.columnType.ATTRIBUTE;
					string displayName = "";
					Type type = sc.type.GetType();
					string colKey = sc.type.ToString();
					string uriEscapedName = "";
					string currentCulture = "";
					// The display language comes from the first Accept-Language entry of the
					// request. When the browser sends none, the default string table is used.
					if (HttpContext.Current.Request.UserLanguages != null && HttpContext.Current.Request.UserLanguages.Length != 0)
					{
						currentCulture = Internationalizer.UserLanguagesParser(HttpContext.Current.Request.UserLanguages[0]);
					}
					// A system column is added by enum value and named from the string table
					// through its ColumnDefs key.
					if (type.Equals(typeof(SystemColumn)))
					{
						settings.AddColumn(((SystemColumn)sc.type));
						if (string.IsNullOrEmpty(currentCulture))
						{
							displayName = strings.GetString(ColumnDefs.getKey((SystemColumn)sc.type));
						}
						else
						{
							displayName = strings.GetString(ColumnDefs.getKey((SystemColumn)sc.type), currentCulture);
						}
						uriEscapedName = Uri.EscapeDataString(((int)sc.type).ToString());
					}
					else
					{
						// A field column is added by name, shown by its localized name when one
						// exists, keyed "f_" plus the name, and flagged multi-value from the field
						// cache. A failed field lookup is logged and leaves multiValue false.
						settings.AddColumn((string)sc.type);
						displayName = (string)sc.type;
						string localizedDn = GetDisplayName(displayName, conn, conn.GetFieldProperties(conn));
						if (localizedDn != null)
						{
							displayName = localizedDn;
						}
						colType = (int)ListingColumn.columnType.FIELD;
						uriEscapedName = Uri.EscapeDataString("f" + sc.type);
						colKey = @"f_" + sc.type;
						try
						{
							FieldInfo fieldInfo = conn.FieldCache.RetrieveTemplateField(conn.Session, (string)sc.type);
							if (fieldInfo != null)
								isMultiValue = fieldInfo.IsMultiValue;
						}
						catch (Exception ex)
						{
							Logger.WriteLogEntry(ex, WLLogLevel.Trace);
						}
					}
					bool hidden = false;
					string type2 = sc.type.ToString();
					// Columns still in neededList were added only for internal use, so they are
					// sent to the client hidden.
					if (neededList.Contains(type2))
					{
						hidden = true;
					}
					ListingColumn c = new ListingColumn() { name = colKey, displayName = displayName, type = colType, isNumeric = false, hidden = hidden, multiValue = isMultiValue, width = sc.width };
					lc.Add(c);
				}
				fli.colTypes = lc.ToArray();

				// Opening the listing with these settings fixes both the column positions and the
				// sort order for all reads that follow.
				FolderListing folderListing = f.OpenFolderListing(settings);
				fli.totalEntries = folderListing.RowCount;
				EntryListingRow[] listingRows = new EntryListingRow[0];
				// An empty folder skips GetRowsData and returns no rows, with totalEntries 0.
				if (folderListing.RowCount > 0)
				{
					listingRows = folderListing.GetRowsData(start + 1, end - start);
				}
				List<ListingRow> listingRowsList = new List<ListingRow>();
				int row = start;
				// The listing and its columns are stored before any rows are read, so a later
				// GetFolderListing2 call can page through this same listing.
				using (new Web.Util.LockWrapper(conn.ActiveFolderListingLock))
				{
					conn.ActiveFolderListing.Listing = folderListing;
					conn.ActiveFolderListing.ColTypes = fli.colTypes;
				}

				foreach (EntryListingRow elr in listingRows)
				{
					ListingRow lr = new ListingRow();
					lr.name = elr.GetDatumAsString(SystemColumn.Name);
					lr.entryId = int.Parse(elr.GetDatumAsString(SystemColumn.Id));
					lr.type = (int)folderListing.GetDatum(row + 1, SystemColumn.EntryType);
					lr.extension = elr.GetDatumAsString(SystemColumn.Extension);
					string flags = elr.GetDatumAsString(SystemColumn.LinkTo);
					// neededColumns and colTypes hold the same number of entries, so both arrays
					// have one slot per column.
					lr.data = new object[(neededColumns.Count)];
					object entryFlags = folderListing.GetDatum(row + 1, SystemColumn.Flags);
					object linkTo = folderListing.GetDatum(row + 1, SystemColumn.LinkTo);
					object entryId = folderListing.GetDatum(row + 1, SystemColumn.Id);
					object templateIdDatum = folderListing.GetDatum(row + 1, SystemColumn.TemplateId);
					int templateColor = -1;
					if (templateIdDatum != null)
					{
						int templateId = Convert.ToInt32(templateIdDatum);
						templateColor = getTemplateColor(conn, templateId);
					}
					lr.isEdoc = false;
					if (((int)entryFlags & (int)EntryFlags.ElectronicDocument) != 0)
					{
						lr.isEdoc = true;
						if (mediaStreamingEnabled)
						{
							lr.mediaMimeType = MediaHelper.GetMediaMimeType(lr.extension);
							if (!string.IsNullOrEmpty(lr.mediaMimeType))
							{
								lr.mediaHandlerUrl = string.Format("mediahandler.ashx?id={0}&t={1}&{2}", entryId, DateTime.Now.Ticks, conn.DbOrRepoParam);
							}
						}
					}
					lr.multiValueFields = new List<string>[neededColumns.Count];
					// Same per-column conversion as in GetFolderListing2, except that here a null
					// size is left null instead of being unboxed.
					for (int i = 0; i < fli.colTypes.Length; i++)
					{
						if (fli.colTypes[i].type == (int)ListingColumn.columnType.ATTRIBUTE)
						{
							lr.data[i] = folderListing.GetDatum(row + 1, i + 1);
							//change file size format on data retrieval
							if (fli.colTypes[i].name.Equals(SystemColumn.TemplateName.ToString()) && lr.data[i] != null)
							{
								string documentSizeDisplay = lr.data[i].ToString();
								string displayName = GetDisplayName(documentSizeDisplay, conn, conn.GetTemplateProperties(conn));
								if (displayName != null)
								{
									lr.data[i] = displayName;
								}
							}
							else if (fli.colTypes[i].name.Equals(SystemColumn.DocPhysSize.ToString()) || fli.colTypes[i].name.Equals(SystemColumn.DocumentSize.ToString()))
							{
								if (lr.data[i] != null)
								{
									lr.data[i] = CalculateDocSizeDisplay((long)lr.data[i]);
								}
							}
							object datum = lr.data[i];
							if (datum != null && datum is DateTime)
							{
								DateTime dt = ((DateTime)datum);
								if (fli.colTypes[i].name == string.Format("{0}", SystemColumn.CreationDate) || fli.colTypes[i].name == string.Format("{0}", SystemColumn.LastModified))
								{
									dt = ConvertDateTimeToUserTimeZone(conn, dt);
								}
								lr.data[i] = string.Format(CultureInfo.CurrentCulture, Util.FieldValueHelper.GetDateTimeFormatString(FieldType.DateTime), dt);
							}
						}
						else
						{
							// Field columns are read by name after the "f_" prefix is removed, the
							// same way GetFolderListing2 reads them.
							string datumAsFieldName = fli.colTypes[i].name;
							if (!string.IsNullOrEmpty(datumAsFieldName) && datumAsFieldName.Length > 2)
							{
								datumAsFieldName = fli.colTypes[i].name.Substring(2);
							}
							lr.data[i] = folderListing.GetDatum(row + 1, datumAsFieldName);
							bool multiValue = false;
							try
							{
								FieldInfo fieldInfo = conn.FieldCache.RetrieveTemplateField(conn.Session, datumAsFieldName);
								multiValue = fieldInfo.IsMultiValue;
								object fieldData = lr.data[i];
								if (fieldData != null && fieldData is DateTime && fieldInfo.Format == FieldFormat.Custom)
								{
									lr.data[i] = elr.GetDatumAsString(datumAsFieldName);
								}
								else
								{
									string displayString = Util.FieldValueHelper.GetFieldAsString(fieldInfo, fieldData, false);
									lr.data[i] = displayString;
									if (multiValue && !string.IsNullOrEmpty(displayString))
									{
										PopulateMultiValueFieldListingRow(lr, row, i, fieldInfo, fieldData, folderListing, templateIdDatum, conn);
									}
								}
							}
							catch (Exception ex)
							{
								Logger.WriteLogEntry(ex, WLLogLevel.Trace);
							}
						}
					}
					setIcon(entryFlags, linkTo, entryId, ref lr, templateColor, templateIdDatum);
					listingRowsList.Add(lr);
					row++;
				}
				// results holds only the requested page, while totalEntries holds the full row
				// count so the client can size its paging.
				fli.results = listingRowsList.ToArray();
			}
			catch (Exception ex)
			{
				// Failures are logged at Error level, and the caller sees failed together with the
				// message.
				Logger.WriteLogEntry(ex, WLLogLevel.Error);
				fli.failed = true;
				fli.errMsg = !String.IsNullOrEmpty(ex.Message) ? ex.Message : "Error retrieving folder contents.";
			}
			return fli;
		}

		/// <summary>
		/// Picks the largest unit whose power of 1024 does not exceed the value and formats the
		/// quotient with fixed-point digits. 1536 gives floor(log base 1024 of 1536) = 1, 1536 /
		/// 1024 = 1.5, so the result is "1.50 KB" under a culture with two decimal digits. Zero is
		/// answered directly as "0 B", because its logarithm cannot index the unit table.
		/// </summary>
		public static string CalculateDocSizeDisplay(long bytes)
		{
			var sizes = new String[] { "B", "KB", "MB", "GB", "TB" };
			if (bytes == 0)
				return "0 B";

			// The unit table has five entries, B to TB, so the index stays in range only below
			// 1024 to the fifth power bytes.
			var i = Convert.ToInt32(Math.Floor(Math.Log(bytes, 1024)));
			var p = (bytes / Math.Pow(1024, i)).ToString("F");
			return p + " " + sizes[i];
		}

		/// <summary>
		/// Fills the value list of one multi-value column in a listing row. When the entry's
		/// template places the field in a field group, " *" is added to the column text. The values
		/// then come from the listing datum, and if the listing holds fewer values than the entry
		/// has, the full value is read from the entry itself.
		/// </summary>
		private void PopulateMultiValueFieldListingRow(ListingRow listingRow, int rowIdx, int colIdx, FieldInfo fieldInfo, object fieldData, FolderListing children, object templateId, WLConnection conn)
		{
			if (templateId != null)
			{
				TemplateInfo templateInfo = conn.FieldCache.RetrieveTemplate(conn.Session, Convert.ToInt32(templateId));
				int fieldIndex = templateInfo.ContainsField(fieldInfo.Name) ? templateInfo.PositionOfField(fieldInfo.Name) : -1;
				// A group id above 0 means the field belongs to a field group of this template.
				// Fields missing from the template get index -1 and no marker.
				if (fieldIndex >= 0 && templateInfo.GetFieldGroupId(fieldIndex) > 0)
				{
					listingRow.data[colIdx] += " *"; // Mark MVFG with an asterisk
				}
			}

			// rowIdx is zero-based, and the listing's value count takes a one-based row.
			int valuesCount = children.GetValueCount(rowIdx + 1, fieldInfo.Name);
			List<string> values = Util.FieldValueHelper.GetFieldAsStringList(fieldInfo, fieldData, GlobalUserSettings.GetUseHijri(HttpContext.Current.Request));
			// If the listing datum yields fewer strings than the listing reports values, the entry
			// is opened and its whole field value is converted instead. The Hijri setting is
			// applied in both cases.
			if (values.Count < valuesCount)
			{
				var entryInfo = Entry.GetEntryInfo(listingRow.entryId, conn.Session);
				fieldData = entryInfo.GetFieldValue(fieldInfo.Name);
				values = Util.FieldValueHelper.GetFieldAsStringList(fieldInfo, fieldData, GlobalUserSettings.GetUseHijri(HttpContext.Current.Request));
			}
			listingRow.multiValueFields[colIdx] = values;
		}

		/// <summary>
		/// Moves a date by the difference between the connection's offset for that date and the
		/// session time zone's UTC offset, both in minutes. Server offset 60 and user offset -300
		/// give a shift of +360 minutes. If either offset cannot be read, the error is logged and
		/// the date is returned unchanged.
		/// </summary>
		public static DateTime ConvertDateTimeToUserTimeZone(WLConnection conn, DateTime dt)
		{
			try
			{
				double serverMinutes = conn.GetTimeZoneOffsetForDate(dt);
				double userMinutes = conn.Session.TimeZone.GetUtcOffset(dt).TotalMinutes;
				// Both offsets are taken for the date itself, so daylight-saving changes on either
				// side are included.
				double minutes = serverMinutes - userMinutes;
				dt = dt.AddMinutes(minutes);
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Error);
			}
			return dt;
		}

		/// <summary>
		/// Returns the date converted to the user's time zone and formatted for the current
		/// culture. A datum that is not a DateTime, or any other failure, is logged and the given
		/// fallback string is returned.
		/// </summary>
		public static string TryConvertDateTimeColumnToUserTimeZone(WLConnection conn, object datum, string datumAsStringFallback)
		{
			try
			{
				return string.Format(CultureInfo.CurrentCulture, Util.FieldValueHelper.GetDateTimeFormatString(FieldType.DateTime), ConvertDateTimeToUserTimeZone(conn, (DateTime)datum));
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Error);
			}
			return datumAsStringFallback;
		}
		/// <summary>
		/// Reads ShowBrowseLink for the current virtual directory from the configuration of the
		/// repository's account. Any exception, including a directory that is not found and leaves
		/// vDir null, gives true.
		/// </summary>
		public static bool getVdirSettings(string repoName)
		{
			try
			{
				WLVirtualDirectory vDir;
				WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(repoName)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vDir);
				return vDir.ShowBrowseLink;
			}
			catch (Exception)
			{
				return true;
			}
		}

		/// <summary>
		/// Turns the user's quick-search text into a query string. For any folder except 1 the
		/// query is limited to that folder's path: query Q in folder \A\B becomes (Q) &amp;
		/// {LF:LOOKIN="\A\B"}. The doubled braces in the format string produce the literal braces.
		/// </summary>
		[WLWebMethod]
		public string GetQuickSearchQuery(string repoName, string input, int folderId)
		{
			string query = "";
			try
			{
				WLConnection conn = GetConnection(repoName);
				SearchPhraseProcessor processor = new SearchPhraseProcessor(strings);
				query = processor.ProcessPhrase(input, conn, null, true);
				// Folder 1 is searched without a path limit.
				if (folderId != 1)
				{
					try
					{
						EntryInfo entry = conn.OpenEntries.GetEntry(folderId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
						// If the folder cannot be opened, the error is logged and the query
						// without the path limit is returned.
						query = string.Format("({0}) & {{LF:LOOKIN=\"{1}\"}}", query, entry.Path);
					}
					catch (Exception ex)
					{
						Logger.WriteLogEntry(ex, WLLogLevel.Error);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Trace);
			}
			return query;
		}
		/// <summary>
		/// Reports the user's multi-download choice and whether the session holds the Export
		/// feature right.
		/// </summary>
		[WLWebMethod]
		public ExportingInfo GetExportRights(string repoName)
		{
			ExportingInfo info = new ExportingInfo();
			WLConnection conn = GetConnection(repoName);
			UserSettings userSettings = conn.SettingsCache.GetUserSettings(conn);
			string downloadOption = userSettings.GetUserAttribute("[SETTINGS]DownloadOption", false);
			// A missing option means zip download. "multiDownloadIndividually" turns zip download
			// off, and any other stored value leaves downloadEntriesAsZip as the new object set
			// it.
			if (downloadOption != null)
			{
				if (downloadOption == "multiDownloadAsZip")
				{
					info.downloadEntriesAsZip = true;
				}
				else if (downloadOption == "multiDownloadIndividually")
				{
					info.downloadEntriesAsZip = false;
				}
			}
			else
			{
				info.downloadEntriesAsZip = true;
			}

			// hasExportRights is true only when the session holds every right in
			// FeatureRights.Export.
			if (conn.Session.HasAllFeatureRights(FeatureRights.Export))
			{
				info.hasExportRights = true;
			}
			else
			{
				info.hasExportRights = false;
			}
			return info;
		}

		/// <summary>
		/// Returns the database or repository parameter of the connection bound to the current
		/// session and request. No repository name is passed in.
		/// </summary>
		[WLWebMethod]
		public string getRepoDBID()
		{
			WLConnection conn = WLConnectionManager.GetConnectionHelper(System.Web.HttpContext.Current.Session, System.Web.HttpContext.Current.Request, true);
			string dbParam = conn.DbOrRepoParam;
			return dbParam;
		}
		/// <summary>
		/// Finds the repository name for a database id within the virtual directory named by the
		/// request. When none matches, the name of the current session's connection is used.
		/// </summary>
		[WLWebMethod]
		public string GetRepoNameByDbid(string dbid)
		{
			try
			{
				string repoName = WLConnectionManager.RepoNameFromDbid(WLConnectionManager.VDirNameFromRequest(HttpContext.Current.Request), dbid);
				if (string.IsNullOrEmpty(repoName))
				{
					repoName = GetRepoName();
				}

				return repoName;
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}
		/// <summary>
		/// Returns the name of the connection bound to the current session and request.
		/// </summary>
		public string GetRepoName()
		{
			try
			{
				WLConnection conn = WLConnectionManager.GetConnectionHelper(System.Web.HttpContext.Current.Session, System.Web.HttpContext.Current.Request, true);
				return conn.Name;
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}
		/// <summary>
		/// Lists the tags the session may use, with id, name, localized display name and watermark
		/// text. On an error the tags read before it are still returned, and the error is logged at
		/// Trace level.
		/// </summary>
		[WLWebMethod]
		public EntryTagInfo[] CacheTagInfo(string repoName)
		{
			List<EntryTagInfo> tagInfoList = new List<EntryTagInfo>();
			try
			{
				WLConnection conn = GetConnection(repoName);
				// The tag reader is disposed when the loop ends or fails.
				using (TagInfoReader reader = conn.Session.EnumAuthorizedTags())
				{
					foreach (ITagInfo ti in reader)
					{
						TagInfo tag = (TagInfo)ti;
						EntryTagInfo eti = new EntryTagInfo();
						eti.id = tag.Id;
						eti.name = tag.Name;
						string displayName = tag.Name;
						// A tag with no localized name for the current culture keeps its raw name
						// as its display name.
						string localizedDn = GetDisplayName(tag.Name, conn, conn.GetTagProperties(conn));
						if (localizedDn != null)
						{
							displayName = localizedDn;
						}
						eti.displayName = displayName;
						eti.watermarkText = tag.WatermarkText;
						tagInfoList.Add(eti);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Trace);
			}
			return tagInfoList.ToArray();
		}

		/// <summary>
		/// Builds the column catalog for the column picker as a list of section headers and a
		/// matching array of column lists. Index 0 holds common system columns, index 1
		/// records-management columns, then one section per template in template order, and the
		/// last index holds fields that belong to no template. With 2 templates the array has 5
		/// entries and the headers are common, records management, template 1, template 2,
		/// unassigned.
		/// </summary>
		[WLWebMethod]
		public ColumnInfo GetColumnInfo(string repoName)
		{
			try
			{
				ColumnInfo colInfo = new ColumnInfo();

				List<string> colHeaders = new List<string>();
				List<string> templateFieldArray = new List<string>();
				if (System.Web.HttpContext.Current.Session["SessionLanguage"] != null)
				{
					colHeaders.Add(strings.GetString("STR_COMMON_COLUMNS"));
					colHeaders.Add(strings.GetString("STR_RECORDS_MANAGEMENT"));
				}
				else
				{
					colHeaders.Add(strings.GetString("STR_COMMON_COLUMNS"));
					colHeaders.Add(strings.GetString("STR_RECORDS_MANAGEMENT"));
				}

				// add Template header and fields
				WLConnection conn = GetConnection(repoName);
				List<WLTemplateInfo> templates = conn.FieldCache.GetAllTemplates(conn.Session);
				foreach (WLTemplateInfo tInfo in templates)
				{
					string displayName = @tInfo.name;
					string localizedDn = GetDisplayName(tInfo.name, conn, conn.GetTemplateProperties(conn));
					if (localizedDn != null)
					{
						displayName = localizedDn;
					}
					colHeaders.Add(displayName);
					templateFieldArray.Add(tInfo.name);
				}

				SystemColumn[] neededSystemColumns = {
													SystemColumn.LinkId,
													SystemColumn.PageCount,
													SystemColumn.CreationDate,
													SystemColumn.LastModified,
													SystemColumn.DocCurrVersSize,
													SystemColumn.DocumentSize,
													SystemColumn.EntryType,
													SystemColumn.Extension,
													SystemColumn.Id,
													SystemColumn.CreatorAcctNm,
													SystemColumn.LastModifiedAcctNm,
													SystemColumn.LinkType,
													SystemColumn.MimeType,
													SystemColumn.Path,
													SystemColumn.ParentEntryId,
													SystemColumn.EntryCreationDate,
													SystemColumn.EntryModificationDate,
													SystemColumn.LinkTo,
													SystemColumn.Normalized,
													SystemColumn.TemplateId,
													SystemColumn.TemplateName,
													SystemColumn.DocPhysSize
			};

				// Templates plus three sections: two fixed sections at the front and the
				// unassigned section at the end.
				colInfo.cols = new Col[(templates.Count + 3)][]; /* array of columns info for each header */


				List<Col> newColList = new List<Col>();

				string currentCulture = "";
				if (HttpContext.Current.Request.UserLanguages != null && HttpContext.Current.Request.UserLanguages.Length != 0)
				{
					currentCulture = Internationalizer.UserLanguagesParser(HttpContext.Current.Request.UserLanguages[0]);
				}

				// Load system columns
				foreach (SystemColumn sysCol in neededSystemColumns)
				{
					string key;
					try
					{
						key = ColumnDefs.getKey(sysCol);
					}
					catch (ArgumentException)
					{
						// getKey names no such column: it is left out of the list.
						continue;
					}
					Col c = new Col();
					if (string.IsNullOrEmpty(currentCulture))
					{
						c.displayName = strings.GetString(key);
					}
					else
					{
						c.displayName = strings.GetString(key, currentCulture);
					}
					c.name = sysCol.ToString();
					newColList.Add(c);
				}

				colInfo.cols[0] = newColList.ToArray();

				SystemColumn[] recordsMgmtSysCols = {
													SystemColumn.IsInHold,
													SystemColumn.LastReviewDate,
													SystemColumn.Disposition,
													SystemColumn.DocWillBeVersioned,
													SystemColumn.DispositionVolumeId,
													SystemColumn.DocInVolume,
													SystemColumn.HasAuditTrail,
													SystemColumn.ShouldAuditCreation,
													SystemColumn.ShouldAuditDoNotModifyFlag,
													SystemColumn.ShouldAuditRedaction,
													SystemColumn.ShouldAuditWatermark,
													SystemColumn.ShouldAuditAuditTrail,
													SystemColumn.ShouldAuditDelete,
													SystemColumn.ShouldAuditDestruction,
													SystemColumn.ShouldAuditExport,
													SystemColumn.ShouldAuditModification,
													SystemColumn.ShouldAuditView
												};

				List<Col> RsMgmtColList = new List<Col>();

				foreach (SystemColumn sysCol in recordsMgmtSysCols)
				{
					string key;
					try
					{
						key = ColumnDefs.getKey(sysCol);
					}
					catch (ArgumentException)
					{
						// getKey names no such column: it is left out of the list.
						continue;
					}
					Col c = new Col();
					if (string.IsNullOrEmpty(currentCulture))
					{
						c.displayName = strings.GetString(key);
					}
					else
					{
						c.displayName = strings.GetString(key, currentCulture);
					}
					c.name = sysCol.ToString();
					RsMgmtColList.Add(c);
				}
				colInfo.cols[1] = RsMgmtColList.ToArray();

				FieldCache fCache = conn.FieldCache;
				// Section i holds template i - 2, so the column lists stay in the same order as
				// the template headers added above.
				for (int i = 2; i < templateFieldArray.Count + 2; i++)
				{
					TemplateInfo tFInfo = fCache.RetrieveTemplate(conn.Session, templateFieldArray[i - 2]);
					colInfo.cols[i] = getTemplateFieldNames(tFInfo, conn);
				}

				// Create last section
				bool isInit = false;
				// The field cache is filled before all fields are enumerated. isInit is passed by
				// ref for CacheAllFields to set.
				fCache.CacheAllFields(conn, ref isInit);
				colHeaders.Add(strings.GetString("STR_UNASSIGNED_FIELDS"));
				using (FieldInfoReader reader = Field.EnumAll(conn.Session))
				{
					List<Col> ufColList = new List<Col>();
					while (reader.Read())
					{
						FieldInfo field = (FieldInfo)reader.Item;
						// Only fields that no template contains go into the last section.
						if (field.ContainingTemplateCount == 0)
						{
							Col c = new Col();
							c.displayName = field.Name;
							string localizedDn = GetDisplayName(field.Name, conn, conn.GetFieldProperties(conn));
							if (localizedDn != null)
							{
								c.displayName = localizedDn;
							}
							c.name = "f_" + field.Name;
							ufColList.Add(c);
						}
					}
					// The last section is written at the final index, which is templates plus two.
					colInfo.cols[colInfo.cols.Length - 1] = ufColList.ToArray();
				}


				colInfo.colHeaders = colHeaders.ToArray();
				return colInfo;
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}

		/// <summary>
		/// Makes one column per template field, in the template's field order. Each has its
		/// localized display name when one exists and the name "f_" plus the field name, the same
		/// key format the listing and the cookie code use.
		/// </summary>
		private static Col[] getTemplateFieldNames(TemplateInfo template, WLConnection conn)
		{
			/* helper functin to getColumnInfo()
			 * --------------------------------
			 * returns an array (of type Col[]) of columns with the proper display name */

			FieldInfo[] templateFields = template.Fields;
			Col[] templateFieldHeaders = new Col[templateFields.Length];
			int i = 0;

			foreach (FieldInfo f in templateFields)
			{
				Col c = new Col();
				c.displayName = f.Name;
				string localizedDn = GetDisplayName(f.Name, conn, conn.GetFieldProperties(conn));
				if (localizedDn != null)
				{
					c.displayName = localizedDn;
				}
				c.name = "f_" + f.Name;
				templateFieldHeaders[i] = c;
				i++;
			}
			return templateFieldHeaders;
		}

		/// <summary>
		/// Returns the page count and electronic-document flag of a document. An id that names a
		/// non-document entry fails the cast, and the exception is thrown again to the caller.
		/// </summary>
		[WLWebMethod]
		public P_DocumentInfo GetDocumentInfo(string repoName, int dId)
		{
			try
			{
				WLConnection conn = GetConnection(repoName);
				EntryInfo entryInfo = Entry.GetEntryInfo(dId, conn.Session);
				DocumentInfo docInfo = (DocumentInfo)entryInfo;
				P_DocumentInfo pdInfo = new P_DocumentInfo();
				pdInfo.pageCount = docInfo.PageCount;
				pdInfo.isEdoc = docInfo.IsElectronicDocument;
				return pdInfo;

			}
			catch (Exception ex)
			{
				throw ex;
			}
		}
		/// <summary>
		/// Returns the metadata of one entry. A missing connection gives err "LoginError" instead
		/// of throwing, and other exceptions are logged at Trace level and thrown again.
		/// </summary>
		[WLWebMethod]
		public MetaData GetMetaData(string repoName, int entryId)
		{
			MetaData md = new MetaData();
			try
			{
				WLConnection conn = GetConnection(repoName);
				if (conn == null)
				{
					md.err = "LoginError";
					return md;
				}
				EntryInfo entryInfo = Entry.GetEntryInfo(entryId, conn.Session);
				md = GetMetadataHelper(conn, entryInfo);
				return md;
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Trace);
				throw ex;
			}
		}

		/// <summary>
		/// Looks up a localized display name for a template, field or tag name in the given
		/// property map. The first time each Chinese language key is seen it is rewritten in the
		/// stored pair: zh-chs and zh-hans become zh-cn, zh-cht and zh-hant become zh-hk. A key
		/// equal to the current culture gives the localized value alone, or value plus the raw name
		/// in brackets. Null means no match, and callers then keep the raw name.
		/// </summary>
		public static string GetDisplayName(string name, WLConnection conn, Dictionary<string, WLConnection.PropertyCollection> propertyMap)
		{
			string localizedDn = null;
			if (propertyMap.TryGetValue(name, out WLConnection.PropertyCollection propertyCollection))
			{
				if (propertyCollection.languages != null)
				{
					string currentCulture = Internationalizer.GetCurrentCultureName();
					foreach (WLConnection.PropertyPair pair in propertyCollection.languages)
					{
						// The key is changed on the pair object held in the map, so the rewritten
						// key remains there for later calls.
						if (pair.key.Equals("zh-chs", StringComparison.InvariantCultureIgnoreCase) || pair.key.Equals("zh-hans", StringComparison.InvariantCultureIgnoreCase))
						{
							pair.key = "zh-cn";
						}
						if (pair.key.Equals("zh-cht", StringComparison.InvariantCultureIgnoreCase) || pair.key.Equals("zh-hant", StringComparison.InvariantCultureIgnoreCase))
						{
							pair.key = "zh-hk";
						}
						// The comparison ignores case. If several pairs match, the last one wins.
						if (pair.key.Equals(currentCulture, StringComparison.InvariantCultureIgnoreCase))
						{
							UserSettings userSettings = conn.SettingsCache.GetUserSettings(conn);
							bool showLocalizedNameOnly = userSettings.showLocalizedNameOnly;
							if (showLocalizedNameOnly)
							{
								localizedDn = pair.value;
							}
							else
							{
								// With showLocalizedNameOnly off, "Rechnung" for the name
								// "Invoice" becomes "Rechnung ( Invoice ) ", trailing space
								// included.
								localizedDn = pair.value + " ( " + name + " ) ";
							}
						}
					}
				}
			}
			return localizedDn;
		}

		/// <summary>
		/// Collects path, template, dates, tags, field values, document relationships and version
		/// entries for one entry. Each part after the tags has its own exception handler, so one
		/// part that fails leaves only that part empty. The outer handler returns whatever was
		/// filled before a failure in the earlier steps.
		/// </summary>
		public static MetaData GetMetadataHelper(WLConnection conn, EntryInfo entryInfo)
		{
			MetaData md = new MetaData();

			try
			{
				try
				{
					md.path = entryInfo.Path;
				}
				catch (Exception)
				{
				}

				// The path is taken from the entry as asked for. A shortcut is then replaced by
				// its target, so every later value describes the target while the path stays the
				// shortcut's.
				if (entryInfo.EntryType == EntryType.Shortcut)
				{
					entryInfo = Entry.GetShortcutTarget(entryInfo.Id, conn.Session);
				}
				md.templateName = entryInfo.TemplateName;

				// This setting is read without its own handler. If it fails, the outer handler
				// returns md with only path and templateName set.
				bool mediaStreamingEnabled = GlobalUserSettings.GetAllowMediaStreaming(HttpContext.Current.Request);
				string localizedDn = GetDisplayName(md.templateName, conn, conn.GetTemplateProperties(conn));
				md.localizedName = localizedDn;
				md.modified = string.Format(CultureInfo.CurrentCulture, Util.FieldValueHelper.GetDateTimeFormatString(FieldType.DateTime), ConvertDateTimeToUserTimeZone(conn, entryInfo.LastModifiedTime));
				md.created = string.Format(CultureInfo.CurrentCulture, Util.FieldValueHelper.GetDateTimeFormatString(FieldType.DateTime), ConvertDateTimeToUserTimeZone(conn, entryInfo.CreationTime));
				List<int> tagids = new List<int>();
				EntryTagCollection entryTagCollection = entryInfo.GetAssignedTags();
				foreach (IEntryTag itag in entryTagCollection)
				{
					EntryTag eTag = (EntryTag)itag;
					tagids.Add(eTag.TagId);
				}
				md.tagIds = tagids.ToArray();
				try
				{
					// Field values are gathered by GetEntryFieldInfos, and a failure leaves fInfo
					// unset.
					FieldValueCollection fieldValues = entryInfo.GetFieldValues();
					List<EntryFieldInfo> lEntryFieldInfo = GetEntryFieldInfos(conn, entryInfo.Id, entryInfo.TemplateName, fieldValues, entryInfo);
					md.fInfo = lEntryFieldInfo.ToArray();
				}
				catch (Exception ex)
				{
					Logger.WriteLogEntry(ex, WLLogLevel.Trace);
				}
				try
				{
					EntryLinkCollection entryLinkCollection = entryInfo.GetEntryLinks();
					// The array has one slot per link. i advances only after a link succeeds, so a
					// failed link lets the next one take its slot, and the unused slots at the end
					// stay null.
					md.documentRelationships = new DocumentRelationshipEntryInfo[entryLinkCollection.Count];
					int i = 0;
					foreach (IEntryLinkInfo iinfo in entryLinkCollection)
					{
					  try
					  {
						EntryLinkInfo linkInfo = (EntryLinkInfo)iinfo;
						EntryLinkTypeInfo entryLinkTypeInfo = EntryLinkType.GetInfo(linkInfo.EntryLinkTypeId, conn.Session);
						DocumentRelationshipEntryInfo drei = new DocumentRelationshipEntryInfo();
						// When this entry is the link's target, the other end is the source and
						// the target label describes the relationship. Otherwise the other end is
						// the target and the source label is used.
						if (linkInfo.TargetId == entryInfo.Id)
						{
							EntryInfo entry = conn.OpenEntries.GetEntry(linkInfo.SourceId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
							drei.relationship = entryLinkTypeInfo.TargetLabel;
							try
							{
								drei.path = linkInfo.SourcePath;
								if (entry.EntryType == EntryType.Document)
								{
									drei.extension = ((DocumentInfo)entry).Extension;
									if (mediaStreamingEnabled)
									{
										if (!string.IsNullOrEmpty(MediaHelper.GetMediaMimeType(drei.extension)))
										{
											drei.mediaHandlerUrl = string.Format("mediahandler.ashx?id={0}&t={1}&{2}", entry.Id, DateTime.Now.Ticks, conn.DbOrRepoParam);
										}
									}
								}
							}
							catch (Exception) { }
							drei.name = entry.Name;
							drei.id = entry.Id;
							drei.type = entry.EntryType;
							md.documentRelationships[i] = drei;
						}
						else
						{
							EntryInfo entry = conn.OpenEntries.GetEntry(linkInfo.TargetId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
							drei.relationship = entryLinkTypeInfo.SourceLabel;
							try
							{
								drei.path = linkInfo.TargetPath;
								if (entry.EntryType == EntryType.Document)
								{
									drei.extension = ((DocumentInfo)entry).Extension;
									if (mediaStreamingEnabled)
									{
										if (!string.IsNullOrEmpty(MediaHelper.GetMediaMimeType(drei.extension)))
										{
											drei.mediaHandlerUrl = string.Format("mediahandler.ashx?id={0}&t={1}&{2}", entry.Id, DateTime.Now.Ticks, conn.DbOrRepoParam);
										}
									}
								}
							}
							catch (Exception) { }
							drei.name = entry.Name;
							drei.id = entry.Id;
							drei.type = entry.EntryType;
							md.documentRelationships[i] = drei;
						}
						i++;
					  }
					  catch (Exception ex)
					  {
						Logger.WriteLogEntry(ex, WLLogLevel.Trace);
					  }
					}
					// Relationships are sorted by name; a link that failed to load is skipped and
					// leaves a null slot, which is left out here.
					md.documentRelationships = md.documentRelationships.Where(x => x != null).OrderBy(x => x.name).ToArray();
				}
				catch (Exception ex)
				{
					Logger.WriteLogEntry(ex, WLLogLevel.Trace);
				}
				try
				{
					if (entryInfo.EntryType == EntryType.Document)
					{
						DocumentInfo docInfo = (DocumentInfo)entryInfo;
						// Each version of the document's version group becomes one entry with id,
						// version number and note. If a version cannot be opened, the error is
						// logged and the entry is still added without name, path or date.
						VersionGroup vg = docInfo.TryGetVersionGroup();
						List<LinkGroupEntryInfo> lgeis = new List<LinkGroupEntryInfo>();
						if (vg != null && vg.Versions != null && vg.Versions.Length != 0)
						{
							foreach (VersionGroupEntry ive in vg.Versions)
							{
								LinkGroupEntryInfo lge = new LinkGroupEntryInfo();
								lge.id = ive.EntryId;
								lge.linkNum = ive.Version;
								lge.comment = ive.Note;
								try
								{
									EntryInfo eLink = conn.OpenEntries.GetEntry(ive.EntryId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
									lge.name = eLink.Name;
									// The version date is converted to the user's time zone and
									// formatted with DateTime.ToString, not with the field date
									// format used elsewhere.
									lge.lastModified = ConvertDateTimeToUserTimeZone(conn, eLink.LastModifiedTime).ToString();
									lge.path = eLink.Path;
									if (eLink.EntryType == EntryType.Document)
									{
										lge.extension = ((DocumentInfo)eLink).Extension;
										if (mediaStreamingEnabled)
										{
											if (!string.IsNullOrEmpty(MediaHelper.GetMediaMimeType(lge.extension)))
											{
												lge.mediaHandlerUrl = string.Format("mediahandler.ashx?id={0}&t={1}&{2}", eLink.Id, DateTime.Now.Ticks, conn.DbOrRepoParam);
											}
										}
									}

								}
								catch (Exception ex)
								{
									Logger.WriteLogEntry(ex, WLLogLevel.Error);
								}
								lgeis.Add(lge);

							}
						}
						// Documents always get a linkGroup, with an empty entries array when there
						// is no version group.
						LinkGroupInfo linkGroupInfo = new LinkGroupInfo();
						linkGroupInfo.entries = lgeis.ToArray();
						md.linkGroup = linkGroupInfo;
					}
				}
				catch (Exception ex)
				{
					Logger.WriteLogEntry(ex, WLLogLevel.Trace);
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Trace);
			}

			return md;
		}

		/// <summary>
		/// Lists an entry's field values for display. The template's fields are walked first in
		/// template order: the first multi-value field of each field group loads the whole group,
		/// and other fields with values are listed one by one. Fields in the value collection that
		/// were not handled yet are added last. Every value goes through MarkupURL, and any
		/// exception returns the list built so far.
		/// </summary>
		private static List<EntryFieldInfo> GetEntryFieldInfos(WLConnection conn, int entryId, string templateName, FieldValueCollection fieldData, EntryInfo entryInfo)
		{
			List<EntryFieldInfo> lEntryFieldInfo = new List<EntryFieldInfo>();
			HashSet<string> fieldsHandled = new HashSet<string>();
			TemplateInfo templateInfo = null;
			try
			{
				if (!string.IsNullOrEmpty(templateName))
				{
					templateInfo = conn.FieldCache.RetrieveTemplate(conn.Session, templateName);
					List<int> fieldGroupIds = new List<int>();
					foreach (FieldInfo fieldInfo in templateInfo.Fields)
					{

						// Id 0 or less means the field is in no group. Only the first multi-value
						// field seen for each group id loads that group.
						int id = templateInfo.GetFieldGroupId(fieldInfo.Name);
						if (fieldInfo.IsMultiValue && !fieldGroupIds.Contains(id) && id > 0)
						{
							fieldGroupIds.Add(id);
							fieldsHandled.Add(fieldInfo.Name);
							DocumentBrowserRow dbr = new DocumentBrowserRow();
							// The group data comes back as strings. An array of one string or
							// fewer adds nothing, but the field is still marked as handled.
							string[] dataArr = dbr.GetFieldDataArrayFromEntryId(entryId, fieldInfo.Name, templateInfo.Id, conn);
							if (dataArr != null && dataArr.Length > 1)
							{
								List<string> values = new List<string>();
								foreach (string str in dataArr)
								{
									EntryFieldInfo efi = new EntryFieldInfo();
									// A string that begins with a newline is kept whole as a name
									// entry with no values, and the name without its first
									// character is marked as handled.
									if (str.Length > 0 && str[0] == '\n')
									{
										efi.name = str;
										fieldsHandled.Add(efi.name.Substring(1, efi.name.Length - 1));
										efi.values = null;
										efi.isMvfg = true;
										lEntryFieldInfo.Add(efi);
									}
									else
									{
										// Any other string is split at its first colon into a name
										// and a single value. "xAmount:12" gives the name
										// "xAmount", the value "12", and marks "Amount" as
										// handled. A string with no colon is skipped.
										int delimiterIndex = str.IndexOf(':');
										if (delimiterIndex > -1)
										{
											efi.name = str.Substring(0, delimiterIndex);
											efi.values = new string[1];
											int valueLength = str.Length - delimiterIndex - 1;
											efi.values[0] = str.Substring(delimiterIndex + 1, valueLength);
											efi.values[0] = MarkupURL(efi.values[0]);
											fieldsHandled.Add(efi.name.Substring(1, efi.name.Length - 1));
											efi.isMvfg = true;
											lEntryFieldInfo.Add(efi);
										}
									}
								}
							}
						}
						else if (!fieldsHandled.Contains(fieldInfo.Name) && fieldData.ContainsField(fieldInfo.Name))
						{
							// A non-group field that has a value is read from the entry and listed
							// under its localized name. The field is marked as handled even when
							// its value is empty, so the last pass never lists it.
							EntryFieldInfo efi = new EntryFieldInfo();
							object fieldData1 = entryInfo.GetFieldValue(fieldInfo.Name);
							List<string> datum = Util.FieldValueHelper.GetFieldAsStringList(fieldInfo, fieldData1, GlobalUserSettings.GetUseHijri(HttpContext.Current.Request));
							if (datum.Count > 0 && datum[0] != "")
							{
								efi.name = fieldInfo.Name;
								string localizedDn = GetDisplayName(efi.name, conn, conn.GetFieldProperties(conn));
								if (localizedDn != null)
								{
									efi.name = localizedDn;
								}
								for (int i = 0; i < datum.Count; i++)
								{
									datum[i] = MarkupURL(datum[i]);
								}
								efi.values = datum.ToArray();
								lEntryFieldInfo.Add(efi);
							}
							fieldsHandled.Add(fieldInfo.Name);
						}
					}

				}
				// This pass covers fields outside the template, and every field when the entry has
				// no template name. Fields already handled are skipped.
				foreach (KeyValuePair<string, object> field in fieldData)
				{
					EntryFieldInfo efi = new EntryFieldInfo();
					FieldInfo fieldInfo = Field.GetInfo(field.Key, conn.Session);
					if (!fieldsHandled.Contains(field.Key))
					{
						string datum = Util.FieldValueHelper.GetFieldAsString(fieldInfo, field.Value, false);
						List<string> values = Util.FieldValueHelper.GetFieldAsStringList(fieldInfo, field.Value, GlobalUserSettings.GetUseHijri(HttpContext.Current.Request));
						if (values.Count > 0 && values[0] != "")
						{
							efi.name = field.Key;
							string localizedDn = GetDisplayName(efi.name, conn, conn.GetFieldProperties(conn));
							if (localizedDn != null)
							{
								efi.name = localizedDn;
							}
							for (int i = 0; i < values.Count; i++)
							{
								values[i] = MarkupURL(values[i]);
							}
							efi.values = values.ToArray();
							lEntryFieldInfo.Add(efi);
						}
					}
				}
			}
			catch (Exception)
			{
			}
			return lEntryFieldInfo;
		}

		//this is the markup from style in choose columns
		public static string MarkupURL(string str)
		{
			// Returns the text HTML-encoded, with each URL match replaced by an anchor.
			return EncodeTextWithLinks(str);
		}

		private static string EncodeTextWithLinks(string str)
		{
			var sb = new System.Text.StringBuilder();
			int last = 0;
			foreach (Match m in Regex.Matches(str, urlMatchPattern))
			{
				// last marks where the previous match ended, so each piece of text between matches
				// is encoded exactly once.
				sb.Append(HttpUtility.HtmlEncode(str.Substring(last, m.Index - last)));
				sb.Append(ReplaceWithLink(m));
				last = m.Index + m.Length;
			}
			sb.Append(HttpUtility.HtmlEncode(str.Substring(last)));
			return sb.ToString();
		}

		public static HyperLinkInfo MarkupURL(string str, WLConnection conn, PageInfo page)
		{
			var matches = Regex.Matches(str, urlMatchPattern);
			List<RectangleInfo[]> matchLocations = new List<RectangleInfo[]>();
			var matchesFound = new List<int>();
			var matchesArray = new List<string>();
			foreach (Match match in matches)
			{
				var value = match.Value;
				if (string.IsNullOrEmpty(System.Text.RegularExpressions.Regex.Match(match.Value, protocolPattern).Value))
				{
					matchesArray.Add("http://" + value);
				}
				else
				{
					matchesArray.Add(value);
				}
				// The list of starting word indexes already claimed is passed back in on each
				// call, so a URL that appears twice is matched to its next unclaimed place on the
				// page.
				URLPositionInfo t = GetCoveredURLRectangles(page, value, conn, matchesFound);
			   matchLocations.Add(t.rectInfo);
				matchesFound = t.wordLocIdxs;
			}
				str = EncodeTextWithLinks(str);

			HyperLinkInfo hlInfo = new HyperLinkInfo();
			hlInfo.text = str;
			hlInfo.matchLocations = matchLocations.ToArray();
			hlInfo.matches = matchesArray.ToArray();
			return hlInfo;
		}
		private static string ReplaceWithLink(Match m)
		{
			string newValue = m.Value;
			var value = m.Value;
			if (string.IsNullOrEmpty(System.Text.RegularExpressions.Regex.Match(m.Value, protocolPattern).Value))
			{
				newValue = "<a href=\"" + HttpUtility.HtmlAttributeEncode("http://" + value) + "\">" + HttpUtility.HtmlEncode(value) + "</a>";
			}
			else
			{
				newValue = "<a href=\"" + HttpUtility.HtmlAttributeEncode(value) + "\">" + HttpUtility.HtmlEncode(value) + "</a>";
			}
			return newValue;
		}

		private static string urlMatchPattern = @"((https?:\/\/|(https?:\/\/)|(ftp?:\/\/)|(file?:\/\/\/)|(mailto?:)|()?www\.)[-a-zA-Z0-9@:%._\+~#=/?&!()$*'"",]{2,256}[^<>\s!.,?])";
		private static string protocolPattern = @"(https?:\/\/|(https?:\/\/)|(ftp?:\/\/)|(file?:\/\/\/)|(mailto?:))";

		public static URLPositionInfo GetCoveredURLRectangles(Obnevio.RepositoryAccess.PageInfo page, string url, WLConnection conn, List<int> foundLocations)
		{
			List<RectangleInfo> adjustedRects = new List<RectangleInfo>();
			var wordLocations = conn.WordLocationCache.GetWordLocations(page);

			// Just in case there are any weird characters states that need to be split, split it by other words and get rid of the empty strings
			string[] urlWordArr = Regex.Split(url, @"[^a-zA-Z0-9@]").Where(s => s != String.Empty).ToArray();
			// urlIdx counts how many URL pieces have matched so far, and wordIdx is the index of
			// the page word being tried as a start.
			int urlIdx = 0;
			int wordIdx = 0;
			List<LfRectangle> coveredWordsList = new List<LfRectangle>();
			foreach (var word in wordLocations)
			{
				// Only a word equal to the first URL piece and not already claimed can start a
				// match.
				if (word.word.Text.Equals(urlWordArr[urlIdx]) && !foundLocations.Contains(wordIdx))
				{
					coveredWordsList.Add(word.rect);
					int docTextIdx = wordIdx + 1;
					urlIdx = 1;
					while (urlIdx < urlWordArr.Length && docTextIdx < wordLocations.Count && wordLocations[docTextIdx].word.Text.Equals(urlWordArr[urlIdx]))
					{
						coveredWordsList.Add(wordLocations[docTextIdx].rect);
						urlIdx++;
						docTextIdx++;
					}
					// If we have reached the end of the URL string
					if (urlIdx == urlWordArr.Length)
					{
						// The whole URL matched, so this start index is claimed and later URLs
						// with the same text must start somewhere else.
						int matchStartingPointDetected = wordIdx;
						foundLocations.Add(matchStartingPointDetected);
						break;
					}
					// otherwise, try other words
					coveredWordsList.Clear();
					// A partial match is thrown away. The scan goes on from the next word, so
					// overlapping starts are still tried.
					urlIdx = 0;
				}
				wordIdx++;
			}
			// The positions are not on the page with the scaling factors from the LFRA, apply scaling differences.
			var preAdjustedRects = coveredWordsList.Select(rect => DocumentService.ConvertDisplayDPI(page, rect)).ToArray();
			// The converted rectangles are merged by DocumentService.JoinRects, which is given the
			// page's image rotation.
			adjustedRects = DocumentService.JoinRects(preAdjustedRects, 31, 11, (int)page.ImageRotation, true).ToList();

			return new URLPositionInfo(adjustedRects.ToArray(), foundLocations);
		}


		/// <summary>
		/// Pairs the rectangles found for one URL with the updated list of claimed word indexes, so
		/// the caller can pass that list on to the next search.
		/// </summary>
		internal class URLPositionInfo
		{
			internal RectangleInfo[] rectInfo;
			internal List<int> wordLocIdxs;
			internal URLPositionInfo(RectangleInfo[] rectInfo, List<int> rectList)
			{
				this.rectInfo = rectInfo;
				this.wordLocIdxs = rectList;
			}
		}

		/// <summary>
		/// Builds the folder path from the top down, for example folders 1, 12 and 40 for folder 40
		/// inside folder 12. It walks up through the parents and inserts each folder at the front.
		/// It stops at the connection's root folder, at folder 1, or when a parent cannot be read.
		/// </summary>
		[WLWebMethod]
		public BreadcrumbEntry[] GetBreadCrumbs(string vdirName, string repoName, int folderId)
		{
			List<BreadcrumbEntry> breadCrumbs = new List<BreadcrumbEntry>();
			try
			{
				WLConnection conn = GetConnection(repoName);
				int rootFolderId = conn.RootFolderId;
				FolderInfo fInfo = Folder.GetFolderInfo(folderId, conn.Session);
				// The loop ends only through one of its breaks, or when a parent lookup gives
				// null.
				while (fInfo != null)
				{
					BreadcrumbEntry be = new BreadcrumbEntry();
					be.id = fInfo.Id;
					if (fInfo.Id == 1)
					{
						be.name = repoName;
						if (WLConnectionManager.CloudMode)
						{
							string repoDisplayName = RepositoryOptions.GetOption("DisplayName", conn.Session);
							if (!string.IsNullOrEmpty(repoDisplayName))
							{
								be.name = repoDisplayName;
							}
						}
					}
					else
					{
						be.name = fInfo.Name;
					}
					// Inserting at index 0 makes the list start at the top folder even though the
					// walk goes upward.
					breadCrumbs.Insert(0, be);
					if (fInfo.Id == rootFolderId || fInfo.Id == 1)
					{
						break;
					}
					try
					{
						fInfo = fInfo.GetParentFolder();
					}
					catch
					{
						break;
					}
				}
			}
			catch (Obnevio.RepositoryAccess.ObnevioRepositoryException ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Trace);
				// A repository error sets the HTTP status to its error code, and the crumbs
				// collected so far are still returned.
				HttpContext.Current.Response.StatusCode = ex.ErrorCode;
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Trace);
			}
			return breadCrumbs.ToArray();
		}

		/// <summary>
		/// Returns the audit reasons defined for the Export event, each with its id and text.
		/// </summary>
		[WLWebMethod]
		public ExportReason[] GetExportAuditReasonOptions(string repoName)
		{
			WLConnection conn = GetConnection(repoName);
			List<ExportReason> auditReasonList = new List<ExportReason>();
			var reasons = conn.Session.GetAuditReasons();
			foreach (var entry in reasons)
			{
				if (entry.Item2 == Obnevio.RepositoryAccess.Audit.AuditEventType.Export)
				{
					ExportReason er = new ExportReason();
					Obnevio.RepositoryAccess.Audit.AuditReason ar = new Obnevio.RepositoryAccess.Audit.AuditReason(entry.Item1, conn.Session);
					// Refresh loads the reason's stored data, and ReasonText and Id are read from
					// it.
					ar.Refresh(false);
					er.name = ar.ReasonText;
					er.id = ar.Id;
					auditReasonList.Add(er);
				}
			}
			return auditReasonList.ToArray();
		}

		/// <summary>
		/// Turns the client's chosen columns into the form SaveSelectedColumnsToCookie stores.
		/// SystemColumn names become enum values, and other names lose an "f_" prefix and stay as
		/// field-name strings. The col objects passed in are changed in place. Returns "success",
		/// and rethrows any error from saving.
		/// </summary>
		[WLWebMethod]
		public string W_SaveSelectedColumnsToCookie(string repoName, Col[] selectedColumns, string cookieName)
		{
			ArrayList selectedColumnsObj = new ArrayList();
			foreach (Col col in selectedColumns)
			{
				try
				{
					SystemColumn syscolumn = (SystemColumn)Enum.Parse(typeof(SystemColumn), col.name);
					selectedColumnsObj.Add(syscolumn);
				}
				catch
				{
					// Only a real "f_" prefix is removed. A name such as "Amount" is kept as it
					// is.
					if (col.name.Length > 2 && col.name.Substring(0, 2) == "f_")
					{
						col.name = col.name.Substring(2); // get rid of the "f_"
					}
					selectedColumnsObj.Add(col.name);
				}
			}
			try
			{
				WLConnection connHelper = GetConnection(repoName);
				SaveSelectedColumnsToCookie(selectedColumnsObj, connHelper, cookieName);
				return "success";
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}


		/// <summary>
		/// Stores the chosen columns in a cookie, under a key made from the connection. Field names
		/// are written as "f" plus the name and system columns as their integer value, each escaped
		/// and joined with spaces: fields "Amount" and "Due Date" give "fAmount fDue%20Date". A
		/// second cookie, named CookieName plus "ModifiedTime", records the UTC time of the change.
		/// </summary>
		public static void SaveSelectedColumnsToCookie(ArrayList SelectedColumns, WLConnection Conn, string CookieName)
		{
			string[] strVal = new string[SelectedColumns.Count];
			for (int i = 0; i < SelectedColumns.Count; ++i)
			{
				if (SelectedColumns[i].GetType() == typeof(string))
				{
					// This "f" plus name form, without the underscore, is the same as the escaped
					// column names GetFolderListing builds for field columns.
					strVal[i] = Uri.EscapeDataString("f" + SelectedColumns[i]);
				}
				else
				{
					strVal[i] = Uri.EscapeDataString(Convert.ToString((int)SelectedColumns[i]));
				}
			}
			string allSelected = string.Join(" ", strVal);

			HttpCookie colCookie = HttpContext.Current.Request.Cookies.Get(CookieName);
			if (colCookie != null)
			{
				colCookie.Path = Web.Util.ScopedCookie.GetPath(HttpContext.Current.Request); // just in case this cookie was previously stored with a different path
			}
			if (colCookie == null)
			{
				colCookie = Web.Util.ScopedCookie.MakeScopedCookie(CookieName, HttpContext.Current.Request);
			}
			// The value is stored per connection key, so values already in the cookie for other
			// repositories stay as they are.
			colCookie.Values[SharedService.CreateKey(Conn)] = allSelected;

			DateTime now = DateTime.Now;
			// The column cookie lasts one year from now in server local time.
			colCookie.Expires = now.AddYears(1);
			HttpContext.Current.Response.Cookies.Add(colCookie);

			string modCookieName = CookieName + "ModifiedTime";
			HttpCookie modCookie = HttpContext.Current.Request.Cookies.Get(modCookieName);
			if (modCookie != null)
			{
				modCookie.Path = Web.Util.ScopedCookie.GetPath(HttpContext.Current.Request);
			}
			if (modCookie == null)
			{
				modCookie = Web.Util.ScopedCookie.MakeScopedCookie(modCookieName, HttpContext.Current.Request);
			}
			// No expiry is set on this cookie, so the browser keeps it for the session only.
			modCookie.Values[SharedService.CreateKey(Conn)] = System.DateTime.UtcNow.ToString();
			HttpContext.Current.Response.Cookies.Add(modCookie);
		}

		/// <summary>
		/// Returns the user's stored root folder id. A missing value, a value that does not parse
		/// (which TryParse leaves as 0), zero, a negative number or any error gives folder 1.
		/// </summary>
		[WLWebMethod]
		public int GetRootFolderId(string repoName)
		{
			int rootId = 1;
			try
			{
				WLConnection conn = GetConnection(repoName);
				UserSettings userSettings = conn.SettingsCache.GetUserSettings(conn);
				if (userSettings.GetUserAttribute("[Settings]RootId", false) != null)
				{
					int.TryParse(userSettings.GetUserAttribute("[Settings]RootId", false), out rootId);
				}
				// After this check the result is always a positive folder id.
				if (rootId <= 0)
				{
					rootId = 1;
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Trace);
			}
			return rootId;
		}

		/// <summary>
		/// Returns the user's choices for opening PDFs and electronic documents in the document
		/// viewer and for media streaming. If reading one of them fails, the ones after it keep the
		/// values the new object set.
		/// </summary>
		[WLWebMethod]
		public OpenSettings GetOpenSettings(string vdir, string repoName)
		{
			OpenSettings oSettings = new OpenSettings();
			try
			{
				WLConnection conn = GetConnection(repoName);
				oSettings.openPdfInDocViewer = GlobalUserSettings.GetOpenPdfAsDoc(conn, HttpContext.Current.Request);
				oSettings.openEdocInDocViewer = GlobalUserSettings.GetOpenEdocAsDoc(conn, HttpContext.Current.Request);
				oSettings.streamMedia = GlobalUserSettings.GetAllowMediaStreaming(HttpContext.Current.Request);
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Trace);
			}
			return oSettings;
		}

		/// <summary>
		/// Reads the template's colour as an integer in BGR order, and gives 0 when the template
		/// has no colour.
		/// </summary>
		public static int getTemplateColor(WLConnection conn, int templateId)
		{
			TemplateInfo ti = conn.FieldCache.RetrieveTemplate(conn.Session, templateId);
			// ToBgr gives the colour's integer in blue-green-red byte order.
			int templateColor = ti.Color.HasValue ? ti.Color.Value.ToBgr() : 0;
			return templateColor;
		}
		
		/// <summary>
		/// Chooses the row's icon image and CSS class. Electronic documents get a class ending in
		/// "Edoc" plus the upper-cased extension, and either a shortcut image or a spacer. Other
		/// shortcuts, where linkTo differs from entryId, get a template icon or a shortcut image.
		/// All remaining entries get a template icon, using template 0 when there is none. A PDF
		/// that is not a shortcut ends with the class "DocumentBrowserNameImage ElectronicFileIcon
		/// EdocPDF" and the image spacer.gif.
		/// </summary>
		public static void setIcon(object EntryFlags, object linkTo, object entryId, ref ListingRow lr, int templateColor, object templateId)
		{
			string imgClass = "";
			string pathToImage = "";

			if ((((int)EntryFlags & (int)Obnevio.RepositoryAccess.EntryFlags.ElectronicDocument) != 0))
			{
				// The class names the extension so the stylesheet can pick an icon per file type.
				// The extension must not be null here.
				imgClass = "DocumentBrowserNameImage ElectronicFileIcon Edoc" + lr.extension.ToUpper();
				if (linkTo != null && entryId != null && (int)linkTo != (int)entryId)
				{
					pathToImage = "~/images/EdocShortcut.gif";
				}
				else
				{
					pathToImage = "~/images/spacer.gif";
				}
			}
			else if (linkTo != null && (int)linkTo != (int)entryId)
			{
				if (templateId != null)
				{
					// The flags are passed as an unsigned integer together with the template's
					// colour and id, and IconHelper picks the icon path from them.
					string Image = IconHelper.GetPathToIcon((uint)(int)EntryFlags, false, templateColor, (int)templateId);
					pathToImage = Image;
					imgClass = "DocumentBrowserNameImage";
				}
				else
				{
					// shortcut
					pathToImage = "~/images/edocshortcut.gif";
					imgClass = "DocumentBrowserNameImage";
				}
			}
			else
			{
				if (templateId != null)
				{
					string Image = IconHelper.GetPathToIcon((uint)(int)EntryFlags, false, templateColor, (int)templateId);
					pathToImage = Image;
				}
				else
				{
					string Image = IconHelper.GetPathToIcon((uint)(int)EntryFlags, false, templateColor, 0);
					pathToImage = Image;
				}
				imgClass = "DocumentBrowserNameImage";
			}
			lr.iconClass = imgClass;
			lr.pathToImage = pathToImage;
		}
	}
}
