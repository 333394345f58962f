using System;
using System.Web;

using Obnevio.RepositoryAccess;
using WebLinkCommon;
using WLConfigUtility;

namespace WebLinkControls
{
	/// <summary>
	/// Summary description for FolderContentsList.
	/// </summary>
	public abstract class FolderContentsList : EntryList
	{
		internal FolderContentsList()
		{
		}

		[System.ComponentModel.Browsable(false)]
		public int FolderID		
		{
			get
			{
				// A FolderID of 0 means no folder, and GetObjectListing then returns null.
				if (this.ViewState["FolderID"] == null)
					return 0;
				else
					return (int) this.ViewState["FolderID"];
			}
			set
			{
				this.ViewState["FolderID"] = value;
				
				// Child controls must exist before paging is reset below, because ResetScrolling
				// and the child counters act on them.
				Initialize();
				this.EnsureChildControls();

				// Set the start index to the first value
				// and make the control scroll to the beginning.
				StartIndex = 1;
				ResetScrolling();

				// Clear the child count, if control is set to not
				// retrieve childen.
				if (RetrieveChildren == false)
				{
					TotalChildren = 0;
					ChildrenDisplayed = 0;
				}
			}
		}

		protected FolderListing Listing;

		public void Close(int ObjectToClose)
		{
			if (Listing!=null)
			{
				FolderInfo entry = Listing.Folder;
				// Passing 0 closes whatever listing is open, regardless of its folder.
				if (entry.Id == ObjectToClose || ObjectToClose == 0)
					Listing = null;
				GC.Collect();
			}
		}

		public override void Reopen()
		{
			try
			{
				if (Listing != null)
				{
					FolderInfo foldr = Listing.Folder;

					EntryListingSettings settings = new EntryListingSettings();
					SetListingParams(settings);

					settings.AddColumn(SystemColumn.EntryName);
					settings.AddColumn(SystemColumn.EntryType);

					UserSettings sett = m_Connection.SettingsCache.GetUserSettings(m_Connection);
					settings.GroupByEntryType = UserSettings.GetBooleanValue(sett["[SETTINGS]ColumnGroupedByFoldersAndDocuments"], false);

					// The listing is rebuilt with the user's grouping setting, which defaults to
					// false when unset.
					Listing = foldr.OpenFolderListing(settings, 100);
				}
			}
			catch (Obnevio.RepositoryAccess.ObnevioRepositoryException leex)
			{
				if (LFError.IsDisconnected(leex))
				{
					OnDisconnected(new System.EventArgs());
				}
				this.Controls.Add(new System.Web.UI.LiteralControl("<script language=javascript>alert(\"" + Util.StringExtensions.JSEscape(leex.Message) + "\");</script>"));
				Logger.WriteLogEntry(leex, WLLogLevel.WARNING);
			}
			catch (Exception ex)
			{
				this.Controls.Add(new System.Web.UI.LiteralControl("<script language=javascript>alert(\"" + Util.StringExtensions.JSEscape(ex.Message) + "\");</script>"));
				Logger.WriteLogEntry(ex, WLLogLevel.WARNING);
			}
		}

		protected override object GetObjectListing()
		{
			try 
			{
				if (FolderID == 0)
				{
					return null;
				}
				if (Listing != null)
				{
					FolderInfo entry = Listing.Folder;
					// If the folder changed, the stale listing is dropped and the new folder
					// is opened below.
					if (entry.Id != FolderID)
					{
						Listing = null;
						GC.Collect();
					}
				}
				if (Listing == null)
				{
					FolderInfo foldr = (FolderInfo) Connection.OpenEntries.GetEntry(FolderID, OpenOption.UseCached, ShortcutOption.FollowShortcut);

					EntryListingSettings settings = new EntryListingSettings();
					SetListingParams(settings);

					settings.AddColumn(SystemColumn.EntryName);
					settings.AddColumn(SystemColumn.EntryType);

					Listing = foldr.OpenFolderListing(settings, 100);
				}
				return Listing;
			} 
			catch (Obnevio.RepositoryAccess.ObnevioRepositoryException leex)
			{
				if (LFError.IsDisconnected(leex))
				{
					OnDisconnected(new System.EventArgs());	
				}
				// This error code is logged but not shown to the user.
				if (leex.ErrorCode != 9013)
				{
					this.Controls.Add(new System.Web.UI.LiteralControl("<script language=javascript>alert(\"" + Util.StringExtensions.JSEscape(leex.Message) + "\");</script>"));
				}
				Logger.WriteLogEntry(leex, WLLogLevel.WARNING);
				return null;
			}
			catch (Exception e)
			{
				this.Controls.Add(new System.Web.UI.LiteralControl("<script language=javascript>alert(\"" + Util.StringExtensions.JSEscape(e.Message) + "\");</script>"));
				Logger.WriteLogEntry(e, WLLogLevel.WARNING);
				return null;
			}
		}

		/// <summary>
		/// Moves StartIndex to the page that holds the named entry. It leaves StartIndex unchanged
		/// when there is no listing, the folder is empty, or no row matches the name.
		/// </summary>
		public void GetStartIndexByName(string name)
		{
			// Get the listing
			EntryListingBase listing = (EntryListingBase)GetObjectListing();
			if (listing == null)
				return;

			//Get the number of rows in listing
			int rows = listing.RowCount;

			// Make sure we're not in an empty folder
			if (rows <= 0)
				return;

			// Look up the row holding the name, as long as it lies within the listing
			for (int i = listing.GetRowNumberForName(name, 1); i > 0 && i <= rows; i = listing.GetRowNumberForName(name, i + 1))
			{
				// The name is compared case-insensitively against the EntryName column of the row
				// that was found.
				if (String.Equals(name, listing.GetDatumAsString(i, SystemColumn.EntryName), StringComparison.OrdinalIgnoreCase))
				{
					// Set the start index to 1 + n * t
					// where n = the previous multiple of the page size.
					StartIndex = 1 + ((i - 1) / MaxLength) * MaxLength;
					break;
				}
			}
		}
	}
}
