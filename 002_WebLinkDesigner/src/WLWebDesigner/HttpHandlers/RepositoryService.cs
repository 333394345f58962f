/*
 * Exposes repository operations as web methods for the designer client: checking login state,
 * logging in, folder listings, breadcrumb paths, trustee search and the default repository of a
 * virtual directory. Connections come from the base class, keyed by virtual directory and
 * repository name, and these calls pass -1 as the third argument. Errors are logged rather than
 * thrown. Repository exceptions also set the HTTP status to their error code. The method then
 * returns whatever it has: a partial or empty array, null, true or an error string. The
 * serializable classes at the end are the shapes sent back to the client.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using Obnevio.RepositoryAccess;
using WLConfigUtility;
using WebLinkControls;
using WebLinkCommon;
using System.Web.Configuration;

namespace WLWebDesigner.HttpHandlers
{
	///<sumary>
	/// Web service for retrieving File information from WebLink
	/// </sumary>
	public class RepositoryService : BaseIHttpHandlerClass
	{
		[WLWebMethod]
		public RepositoryEntry[] GetBreadcrumbToEntry(string vdirName, string repoName, int entryId)
		{
			List<RepositoryEntry> breadCrumbList = new List<RepositoryEntry>();
			WLConnection wlConnection = null;
			try
			{
				wlConnection = GetConnection(vdirName, repoName, -1);
				// The walk starts at the entry's parent, so the entry itself is never part of the
				// breadcrumb.
				EntryInfo entry = Entry.GetEntryInfo(entryId, wlConnection.Session).GetParentFolder();
				while (entry != null)
				{
					RepositoryEntry wlEntry = new RepositoryEntry();
					wlEntry.id = entry.Id;
					wlEntry.name = entry.Name;
					wlEntry.entryType = WLBookmark.BOOKMARK_TYPE.FOLDER.ToString();
					wlEntry.path = entry.Path;
					// Inserting at index 0 while climbing upward leaves the list ordered root
					// first. For example, entry 57 in folder 12 under root 1 gives [1, 12].
					breadCrumbList.Insert(0, wlEntry);
					// Id 1 is treated as the repository root: its name is replaced and the walk
					// stops there.
					if (entry.Id == 1)
					{
						// Repository name
						var displayName = new RepositoryOptions(wlConnection.Session).GetOptionInstance("DisplayName", wlConnection.Session);
						// In cloud mode a non-empty DisplayName repository option is shown;
						// otherwise the requested repository name is used.
						if (WLConfigHelper.CloudMode && !string.IsNullOrEmpty(displayName))
						{
							breadCrumbList[0].name = displayName;
						}
						else
						{
							breadCrumbList[0].name = repoName;
						}
						break;
					}

					entry = entry.GetParentFolder();
				}
			}
			catch (ObnevioRepositoryException ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
				HttpContext.Current.Response.StatusCode = ex.ErrorCode;
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}

			// After an exception, the entries collected before it are still returned.
			return breadCrumbList.ToArray();
		}

		[WLWebMethod]
		public RepositoryEntry[] GetFolderListing(string vdirName, string repoName, int folderId)
		{
			List<RepositoryEntry> folderEntriesList = new List<RepositoryEntry>();
			WLConnection wlConnection = null;
			try
			{
				wlConnection = GetConnection(vdirName, repoName, -1);
				FolderInfo folderInfo = Folder.GetFolderInfo(folderId, wlConnection.Session);

				//Generate folder and document listing
				EntryListingSettings gmlSettings = new EntryListingSettings();
				gmlSettings.GroupByEntryType = true;
				gmlSettings.AddColumn(SystemColumn.ID);
				gmlSettings.AddColumn(SystemColumn.NAME);
				gmlSettings.AddColumn(SystemColumn.PATH);
				gmlSettings.AddColumn(SystemColumn.ENTRYFLAGS);
				gmlSettings.AddColumn(SystemColumn.SHORTCUT_ID);
				gmlSettings.AddColumn(SystemColumn.CURRENTVERSIONNUM);
				FolderListing folderListing = folderInfo.OpenFolderListing(gmlSettings);
				// Listing rows are 1-based, so the loop runs from 1 through RowCount inclusive.
				for (int i = 1; i <= folderListing.RowCount; i++)
				{
					RepositoryEntry wlEntry = new RepositoryEntry();
					wlEntry.id = (int)folderListing.GetDatum(i, SystemColumn.ID);
					wlEntry.name = folderListing.GetDatumAsString(i, SystemColumn.NAME);
					wlEntry.path = folderListing.GetDatumAsString(i, SystemColumn.PATH);
					EntryFlags entryFlags = (EntryFlags)folderListing.GetDatum(i, SystemColumn.ENTRYFLAGS);
					// Aliases and shortcuts are reported as FOLDER, the same as real folders;
					// every other entry starts as DOCUMENT.
					wlEntry.entryType = (entryFlags.HasFlag(EntryFlags.IsAlias) ||
								   entryFlags.HasFlag(EntryFlags.IsShortcut) ||
								   entryFlags.HasFlag(EntryFlags.IsFolder)) ?
								   "FOLDER" :
								   "DOCUMENT";
					var shortcutId = folderListing.GetDatum(i, SystemColumn.SHORTCUT_ID);
					// A non-null shortcut ID column marks the row as a shortcut for icon choice,
					// and the flags are passed as their raw unsigned value.
					wlEntry.icon = IconHelper.GetPathToIcon((uint)entryFlags, (shortcutId != null), 0, 0);
					// Drops the first two characters of the path returned by IconHelper; a path
					// shorter than two characters would throw here.
					wlEntry.icon = wlEntry.icon.Substring(2);
					// Equals is ordinal and case-sensitive. The type is refined from the entry at
					// the shortcut ID only when the text set above matches
					// EntryType.Document.ToString() exactly.
					if (wlEntry.entryType.Equals(EntryType.Document.ToString()))
					{
						EntryInfo entryInfo = Entry.GetEntryInfo((int)folderListing.GetDatum(i, SystemColumn.SHORTCUT_ID), wlConnection.Session);
						wlEntry.entryType = entryInfo.EntryType.ToString();
					}
					folderEntriesList.Add(wlEntry);
				}
			}
			catch (ObnevioRepositoryException ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
				HttpContext.Current.Response.StatusCode = ex.ErrorCode;
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}

			return folderEntriesList.ToArray();
		}

		[WLWebMethod]
		public WebTrustee[] GetTrusteeListing(string vdirName, string repoName, string searchString)
		{
			List<WebTrustee> webTrusteeList = new List<WebTrustee>();
			try
			{
				TrusteeHandler trusteeHandler = new TrusteeHandler(GetConnection(vdirName, repoName, -1));
				// Matching on searchString is done inside TrusteeHandler.GetUserList; this method
				// only converts the result to an array.
				webTrusteeList = trusteeHandler.GetUserList(searchString);
			}
			catch (ObnevioRepositoryException ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
				HttpContext.Current.Response.StatusCode = ex.ErrorCode;
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}

			return webTrusteeList.ToArray();
		}

		[WLWebMethod]
		public DefaultRepoDbid GetDefaultRepoForVdir(string vdirName)
		{
			try
			{
				DefaultRepoDbid repo = new DefaultRepoDbid();
				WLVirtualDirectory virtualDir;
				// The default login entry is read twice, once for its database name and once for
				// its DBID. Any exception on this path is logged and the method returns null.
				WLConfigHelper.GetConfiguration(GetAccountId()).TryGetWLVirtualDirectory(vdirName, out virtualDir);
                repo.repo = virtualDir.GetDefaultLoginEntry().Database;
                repo.dbid = virtualDir.GetDefaultLoginEntry().DBID;
				return repo;
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}

			return null;
		}

		[WLWebMethod]
		public bool GetNeedsLogin(string vdirName, string repoName, int dbid)
		{
			// Cloud mode never asks for an interactive login.
			if (WLConfigHelper.CloudMode)
			{
				return false;
			}

			try
			{
				WLConnection connection = GetExistingConnection(vdirName, repoName, dbid);
				// No existing connection, or one already connected, means no prompt. Only an
				// existing but disconnected connection, or an error while checking, falls through
				// to true.
				if (connection == null || connection.IsConnected())
				{
					return false;
				}
			}
			catch (ObnevioRepositoryException ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
				HttpContext.Current.Response.StatusCode = ex.ErrorCode;
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}

			return true;
		}

		[WLWebMethod]
		public string Login(string vdirName, string repoName, string username, string password, bool needsManageTrustee)
		{
			try
			{
				WLConnection connection = null;
				// An empty username and empty password together select an integrated Windows
				// connection. needsManageTrustee switches to the WithCheckForManageTrustee
				// variants.
				if (string.IsNullOrEmpty(username) && string.IsNullOrEmpty(password))
				{
					if (!needsManageTrustee)
					{
						connection = GetWindowsConnection(vdirName, repoName);
					}
					else
					{
						connection = GetWindowsConnectionWithCheckForManageTrustee(vdirName, repoName);
					}
				}
				else
				{
					if (!needsManageTrustee)
					{
						connection = GetConnection(vdirName, repoName, -1, username, password, true);
					}
					else
					{
						connection = GetConnectionWithCheckForManageTrustee(vdirName, repoName, -1, username, password, true);
					}
				}

				// An empty string tells the client the login succeeded; any non-empty return is a
				// message to show.
				if (connection.IsConnected())
				{
					return "";
				}
			}
			catch (ObnevioRepositoryException ex)
			{
				// The bad-login text is localized to the session's stored language when one
				// exists.
				if (ex.ErrorCode == 9010) // Bad login credentials.
				{
					if (HttpContext.Current.Session["lang"] != null)
					{
                        return Obnevio.WebLink.Resources.StringTable.GetString("STR_BAD_LOGIN", HttpContext.Current.Session["lang"].ToString());
					}
					else
					{
                        return Obnevio.WebLink.Resources.StringTable.GetString("STR_BAD_LOGIN");
					}
				}
				else
				{
					Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                    // Other errors return the exception message, or the generic LOGIN_FAILED text
                    // when the message is empty.
                    return !string.IsNullOrEmpty(ex.Message) ? ex.Message : Obnevio.WebLink.Resources.StringTable.GetString("LOGIN_FAILED");
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                return !string.IsNullOrEmpty(ex.Message) ? ex.Message : Obnevio.WebLink.Resources.StringTable.GetString("LOGIN_FAILED");
			}

            // Reached when a connection was created but reports that it is not connected.
            return Obnevio.WebLink.Resources.StringTable.GetString("LOGIN_FAILED");
		}

		[WLWebMethod]
		public void LogOut()
		{
			// Delegates to the base-class overload with a null argument.
			LogOut(null);
		}
	}

    [Serializable]
    public class DefaultRepoDbid
    {
        public string repo;
        public int dbid;
    }

	[Serializable]
	public class RepositoryEntry
	{
		public int id;
		public string name;
		/// <summary>
		/// Holds FOLDER or DOCUMENT; listing entries may instead carry an EntryType name from the
		/// refinement in GetFolderListing.
		/// </summary>
		public string entryType;
		public string path;
		public string icon;
	}

	[Serializable]
	public class WebTrustee
	{
		public string name;
		public string sid;
		public WebTrusteeType trusteeType;
		public string iconClass;
	}
}
