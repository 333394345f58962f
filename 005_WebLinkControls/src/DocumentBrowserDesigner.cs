/*
 * Produces the design-time HTML preview for a document browser: a table with Name and ID headers,
 * sample rows and a fixed sample pager. The number of rows comes from the component's MaxLength.
 * Whether rows show as subfolders, documents or both comes from the DocumentBrowser's ShowFolders
 * and ShowNonFolders.
 */
using System.Web.UI.Design;

namespace WebLinkControls
{
  /// <summary>
  /// A Control Designer class for the design time UI for DocumentBrowser
  /// </summary>
  public sealed class DocumentBrowserDesigner : ScrollDesigner
  {
    private string RenderBranch(int Size)
    {
      // headers
      string s = "<table cellpadding=0 cellspacing=1 class=DocumentBrowserDisplayTable>" +
          "<thead>" +
            "<tr>" +
              "<td class=\"EntrySorterCell EntrySorterNameCell\"><a href=set>Name<a></td>" +
              "<td class=\"EntrySorterCell\"><a href=set>ID<a></td>" +
            "</tr>" +
          "</thead>" +
          "<tbody>";

      // rows
      bool Folder = true; bool NonFolder = true;
      // This is an exact type match, so a subclass of DocumentBrowser keeps the defaults and shows
      // both kinds.
      if (Component.GetType() == typeof(DocumentBrowser))
      {
        DocumentBrowser dc = (DocumentBrowser)Component;
        Folder = dc.ShowFolders;
        NonFolder = dc.ShowNonFolders;
      }

      if (Folder || NonFolder)
      {
        // With both kinds shown, rows alternate starting with a folder; Size 3 gives Subfolder,
        // Document, Subfolder. With only one kind, every row is that kind, and with neither, no
        // rows are drawn.
        bool isRowFolder = Folder;
        for (int i = 0; i < Size; i++)
        {
          // Even rows get the plain class and odd rows add the alternate class; the quotes are
          // needed because that value contains a space.
          string attrib = (i % 2 == 0) ? "DocumentBrowserCell" : "\"DocumentBrowserCell DocumentBrowserAlternateRow\"";
          s +=
            "<tr><td class=" + attrib + "><a href=set class=DocumentBrowserNameImage style=\"padding-left:0px\"><nobr>";
          if (isRowFolder)
          {
            s += "<img src=\"images/iFolderClosed.gif\" border=0 style=\"margin-right:10px\">Subfolder";
          }
          else
          {
            s += "<img src=\"images/DocPage0.gif\" border=0 style=\"margin-right:10px\">Document";
          }

          s += "</nobr></a></td><td class=" + attrib + ">" + (i + 1).ToString() + "</td></tr>";

          if ((Folder && NonFolder))
            isRowFolder = !isRowFolder;
        }
      }
      s += "<tr><td colspan=2><a href=set class=PageableListJumpToPage>&lt;</a><a href=set class=PageableListJumpToPage>1</a><span class=PageableListCurrentPage>2</span><a href=set class=PageableListJumpToPage>3</a><a href=set class=PageableListJumpToPage>&gt;</a></td></tr></tbody></table>";
      return s;
    }

    public override string GetDesignTimeHtml()
    {
      // The component must be an EntryList, or the cast throws; its MaxLength sets how many sample
      // rows are drawn.
      EntryList browser = (EntryList)Component;
      return RenderOpenTag() + RenderBranch(browser.MaxLength) + RenderCloseTag();
    }
  }
}
