using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Collections;
using WebLinkCommon;
using Obnevio.DocumentServices;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{

    #region VersionDisplayDesigner
	public sealed class VersionDisplayDesigner : ScrollDesigner
	{
		public override string GetDesignTimeHtml()
		{
			string baseContent;

			baseContent = "<table cellpadding=0 cellspacing=1 class=VersionDisplayTable>" + "<thead><tr><td class=VersionDisplayVersionHeader>Version</td><td class=VersionDisplayDocumentHeader>Document</td></tr></thead>" + "<tbody><tr><td class=VersionDisplayVersionCell>1</td>" + "<td class=VersionDisplayNameCell><a><nobr>" + "SAMPLE1" + "</nobr></a></td></tr>" + "<tr><td class=\"VersionDisplayVersionCell VersionDisplayAlternateRow\">2</td>" + "<td class=\"VersionDisplayNameCell VersionDisplayAlternateRow\"><a class=VersionDisplayClickableName><nobr>" + "SAMPLE2" + "</nobr></a></td></tr>" + "<tr><td class=VersionDisplayVersionCell>3</td>" + "<td class=VersionDisplayNameCell><a class=VersionDisplayClickableName><nobr>" + "SAMPLE3" + "</nobr></a></td></tr>" + "<tr><td class=\"VersionDisplayVersionCell VersionDisplayAlternateRow\">4</td>" + "<td class=\"VersionDisplayNameCell VersionDisplayAlternateRow\"><a class=VersionDisplayClickableName><nobr>" + "SAMPLE4" + "</nobr></a></td></tr></tbody></table>";

			return this.RenderOpenTag() + baseContent + this.RenderCloseTag();
		}
	}
#endregion

    #region VersionDisplay
	
	[ToolboxData("<{0}:VersionDisplay runat=server></{0}:VersionDisplay>"),	Designer(typeof(VersionDisplayDesigner), typeof(System.ComponentModel.Design.IDesigner))]
	public sealed class VersionDisplay : TabularList, IDocumentDisplay
	{
		// The document whose versions we're listing
		DocumentInfo m_SourceDocument = null;
		
		// A header for the versions column
		HtmlTableCell m_VersionColHeader = null;

		// A header for the names column
		HtmlTableCell m_NameColHeader = null;

		// We store versions in an array so that we don't have to keep requesting the version
		// group each time we want to get a version.
		ArrayList m_Versions = null;

		/// <summary>
		/// Lists the versions in the source document's version group; only rows for other versions
		/// are shown as links.
		/// </summary>
		public VersionDisplay() : base() 	{ }
	
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);

			//These strings we want in localization
			m_VersionColHeader.InnerText = m_strings.GetString("STR_LINK");
			m_NameColHeader.InnerText = m_strings.GetString("STR_DOCUMENT");
		}

		protected override void CreateChildControls()
		{
			base.CreateChildControls ();

			//Create the row in the header rows section
			HtmlTableRow HeaderRow = new HtmlTableRow ();
			m_VersionColHeader = new HtmlTableCell ();
			m_NameColHeader = new HtmlTableCell ();
			HeaderRow.Cells.Add (m_VersionColHeader);
			HeaderRow.Cells.Add (m_NameColHeader);
			DisplayTHead.Controls.Add(HeaderRow);

			// Stylesheet settings			
			m_VersionColHeader.Attributes["class"] = "VersionDisplayVersionHeader";
			m_NameColHeader.Attributes["class"] = "VersionDisplayDocumentHeader";
		}

		#region Selection Event
		protected override void Child_Selected(object sender, EventArgs e)
		{
			// The selected row's document id is passed on to SelectedVersion subscribers.
			OnSelectedVersion(new SelectedLinkEventArgs(((VersionRow) sender).DocID));
		}
		
		#endregion

		internal override void SetInitialRowValues(PageableRow ChildRow, Object Listing, int ListingIndex)
		{
			base.SetInitialRowValues (ChildRow, Listing, ListingIndex);

			VersionRow MyRow = (VersionRow) ChildRow;

			// ListingIndex is 1-based, while m_Versions is 0-based.
			VersionGroupEntry CurrentVer = (VersionGroupEntry) m_Versions[ListingIndex - 1];
			// ReturnShortcut keeps shortcut entries as they are instead of following them.
			EntryInfo VersionEntry = Connection.OpenEntries.GetEntry (CurrentVer.EntryId, OpenOption.UseCached, ShortcutOption.ReturnShortcut);

			string Path = "";
			try
			{
				// Path failures are ignored and leave the path empty, so the row still renders.
				Path = VersionEntry.Path;
			}
			catch
			{
			}

			MyRow.Version = ListingIndex;
			MyRow.DocID = VersionEntry.Id;
			MyRow.DocName = VersionEntry.Name;
			MyRow.DocPath = Path;
			// The document currently being shown is listed without a link.
			MyRow.ShowLink = VersionEntry.Id != m_SourceDocument.Id;

			TemplateInfo tempInfo = MetadataUtility.GetTemplateByEntryID(this.Connection.Session, VersionEntry.Id, Connection);
			if (tempInfo != null)
			{
				MyRow.TemplateID = tempInfo.Id;
			}
			else
			{
				MyRow.TemplateID = 0;
			}
		}

		/// <summary>
		/// Instantiates a VersionRow that can be inserted as a row in the
		/// version list.
		/// </summary>
		/// <returns></returns>
		internal override PageableRow InstantiateChild()
		{
			VersionRow result = new VersionRow();
			return result;
		}


        #region IDocumentDisplay Members

		// The SelectedVersion event
		public delegate void SelectedVersionEventHandler(object sender, SelectedLinkEventArgs args);
		public event SelectedVersionEventHandler SelectedVersion;

		/// <summary>
		/// Handles firing the Selected event.
		/// </summary>
		/// <param name="args">The id of the selected version</param>
		void OnSelectedVersion(SelectedLinkEventArgs args)
		{
			if (SelectedVersion != null)
			{
				SelectedVersion (this, args);
			}
		}

		protected override object GetObjectListing()
		{
			// If no doc has been set, we can't do anything
			if (m_SourceDocument == null)
			{
				return null;
			}

			// Get the version group
			VersionGroup VerGroup = m_SourceDocument.TryGetVersionGroup();

			// If the version group doesn't exist, we had better return null
			return VerGroup;
		}

		protected override int GetChildCountFromListing(Object Listing)
		{
			m_Versions = new ArrayList ();
			// Rebuilds m_Versions on every count so that indexes match SetInitialRowValues; null
			// entries are skipped, so row numbers follow the filtered order.
			VersionGroup VerGroup = m_SourceDocument.TryGetVersionGroup();

			// If the version group is null, it means that we have no versions of this document to display
			if (VerGroup == null || VerGroup.Versions == null || VerGroup.Versions.Length == 0)
			{
				return 0;
			}

			// Otherwise, pick out any versions that aren't null and add them to our list
			foreach (VersionGroupEntry Ver in VerGroup.Versions)
			{
				if (Ver != null)
				{
					m_Versions.Add (Ver);
				}
			}

			return m_Versions.Count;
		}

		protected override void PreloadListingData(Object Listing, int Start, int Count)
		{

		}

		protected override void StyleDisplayTable(HtmlGenericControl DisplayTable)
		{
			base.StyleDisplayTable (DisplayTable);
			DisplayTable.Attributes["cellspacing"] = "1";
			DisplayTable.Attributes["class"] = "VersionDisplayTable";
		}

		public void SetDocument(DocumentInfo SourceDocument, DocumentPageCache SourcePages)
		{
			// We ignore SourcePages
			m_SourceDocument = SourceDocument;
			// Assigning a document reloads the list immediately.
			LoadAndDisplayChildren();
		}

		public void SetPage(PageInfo SourcePage, int PageNumber)
		{
			// Nothing to do here
		}

		#endregion

    }
	#endregion
}
