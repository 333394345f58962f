using System.Web.UI.HtmlControls;

namespace WebLinkControls
{
    /// <summary>
    /// Base class for any list that displays in a tabular fashion (tag table, version table).
    /// </summary>
    public abstract class TabularList : PageableList 
    {
        /// <summary>
        /// Header section of the table; derived lists fill it with column headings.
        /// </summary>
        internal HtmlGenericControl DisplayTHead;

        internal TabularList()
            : base()
        {}

        /// <summary>
        /// This function creates the table, body, and header that will be used for displaying the list items.
        /// </summary>
        protected override void InstantiateChildContainer()
        {
            // Builds div.BrowserBody > table > (thead, tbody). The list items go into
            // ChildContainer, which is the tbody.
            HtmlGenericControl Table = new HtmlGenericControl("table");
            // Styled before anything is added, so an override sees an empty table.
            StyleDisplayTable(Table);

            ChildContainer = new HtmlGenericControl("tbody");
            DisplayTHead = new HtmlGenericControl("thead");
            
            HtmlGenericControl BrowserBody = new HtmlGenericControl("div");
            BrowserBody.Attributes["class"] = "BrowserBody";

            DisplayDiv.Controls.Add(BrowserBody);
            BrowserBody.Controls.Add(Table);

            // thead is added before tbody so the header renders above the rows.
            Table.Controls.Add(DisplayTHead);
            Table.Controls.Add(ChildContainer);
        }

        /// <summary>
        /// Creates a footer below the table and adds the Next and Previous links to it.
        /// </summary>
        protected override void InstantiateNextAndPreviousLinks()
        {
            // The footer is added to DisplayDiv after the body, so the paging links appear below
            // the table.
            HtmlGenericControl BrowserFooter = new HtmlGenericControl("div");
            BrowserFooter.Attributes["class"] = "BrowserFooter";

            DisplayDiv.Controls.Add(BrowserFooter);

            AddLinksToContainer(BrowserFooter);
        }

        /// <summary>
        /// Called when the entire table needs to be styled. Derived classes may override this to apply
        /// their own styling.
        /// </summary>
        /// <param name="DisplayTable">The entire table.</param>
        protected virtual void StyleDisplayTable(HtmlGenericControl DisplayTable)
        {
            // Removes the browser's default cell spacing so that spacing comes from the
            // stylesheet.
            DisplayTable.Attributes["cellpadding"] = "0";
            DisplayTable.Attributes["cellspacing"] = "0";
        }   
    }

}
