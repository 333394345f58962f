/*
 * Shows search refinements: for each of four system columns, the control lists the values found in
 * the current search's results, with counts, as postback links. A clicked link posts a JSON
 * RefineArg back to this control. RaisePostBackEvent turns it into a constraint, ANDs it with the
 * existing command, starts the new search, and hands it to the SearchResultsBrowser8 named by
 * SearchResultControlID.
 */
using System;
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.Script.Serialization;
using System.Web;

namespace WebLinkControls
{
    public class RefinementControl : System.Web.UI.WebControls.WebControl, System.Web.UI.INamingContainer, IPostBackEventHandler
    {
        /// <summary>
        /// Holds the Search through SearchResultsBrowserBase, which is built over this control's
        /// ViewState.
        /// </summary>
        private SearchResultsBrowserBase m_searchBase;

        public Obnevio.RepositoryAccess.Search Search
        {
            get { return m_searchBase.Search; }
            set { m_searchBase.Search = value; }
        }
        /// <summary>
        /// The ID looked up through Page.FindControl to receive the refined search. If no
        /// SearchResultsBrowser8 is found, the refined search is not handed to any browser.
        /// </summary>
        public string SearchResultControlID { get; set; }

        public RefinementControl()
        {
            m_searchBase = new SearchResultsBrowserBase(ViewState);
            throw new Exception("This control is not done yet");
        }
        
        Internationalizer Internationalizer = new Internationalizer();
        #region IPostBackEventHandler Members

        public void RaisePostBackEvent(string eventArgument)
        {
            var ser = new JavaScriptSerializer();
            // The argument is the JSON that Refiner serialized into each link.
            var arg = ser.Deserialize<RefineArg>(eventArgument);
            RefineSearch(arg);
        }
        private void RefineSearch(RefineArg arg)
        {
            var session = Search.Session;
            // The new command keeps the old one in parentheses and adds the constraint. For
            // example, "X" with a creator value of "Ann" becomes (X) & {LF:Creator="Ann"}.
            var newSearch = SearchHelper.CreateSearchObject(session, "(" + Search.Command + ") & " + GetConstraint(arg));
            // The search is started before it is handed to the browser control.
            newSearch.BeginRun(true);
            var browser = Page.FindControl(this.SearchResultControlID) as SearchResultsBrowser8;
            if (browser != null)
                browser.Search = newSearch;

        }
        /// <summary>
        /// Maps the field and value of a RefineArg to a search-syntax constraint for one of four
        /// system columns. Any other field throws.
        /// </summary>
        private static string GetConstraint(RefineArg arg)
        {
            switch (arg.FieldName)
            {
                case Obnevio.RepositoryAccess.SystemColumn.EntryCreationTime:
                    // Only the date part is kept, and the constraint spans that whole day, from
                    // midnight to the next midnight, using short date strings.
                    var asDate = DateTime.Parse(arg.Value);
                    return String.Format("{{LF:Created >= \"{0} 12:00:00 AM\", Created < \"{1} 12:00:00 AM\"}}", asDate.Date.ToShortDateString(), asDate.Date.AddDays(1).ToShortDateString());
                case Obnevio.RepositoryAccess.SystemColumn.EntryDocumentId:
                    // The id is taken as a number, so a posted value cannot add to the query.
                    return String.Format("{{[{0}]}}", int.Parse(arg.Value));
                case Obnevio.RepositoryAccess.SystemColumn.EntryCreator:
                    // Quotes in a value are doubled, as the search syntax reads them.
                    return String.Format("{{LF:Creator=\"{0}\"}}", arg.Value.Replace("\"", "\"\""));
                case Obnevio.RepositoryAccess.SystemColumn.EntryVolume:
                    return String.Format("{{LF:volname=\"{0}\"}}", arg.Value.Replace("\"", "\"\""));

            }
            // Reached for any column not listed above.
            throw new Exception();
        }
        #endregion

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Strings must be loaded before OnPreRender looks up column display names through
            // them.
            Internationalizer.LoadStrings();
        }
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // With no search there is nothing to analyze, and no refiners are added.
            if (this.Search == null)
                return;
            var demos = AnalyzeDemographics(this.Search);
            foreach (var dc in demos)
            {
                // Only fields with at least two distinct values get a row of links.
                if (dc.Values.Count > 1)
                {
                    var fieldDisplayName = EntrySorter.GetColumnName(dc.FieldName, Internationalizer);

                    var refiner = new Refiner(fieldDisplayName, dc, this);
                    this.Controls.Add(refiner);
                }
            }
        }
        private static List<Demographic> AnalyzeDemographics(Obnevio.RepositoryAccess.Search search)
        {
            var listingParams = GetParams(search);
            // Int32.MaxValue requests the full result listing, with only the four columns set in
            // GetParams.
            var files = search.GetResultListing(listingParams, Int32.MaxValue);
            var collector = new DataCollector();
            return collector.CollectDemographics(files);
        }

        /// <summary>
        /// The listing contains only the columns that GetConstraint can turn into constraints.
        /// </summary>
        private static Obnevio.RepositoryAccess.SearchListingSettings GetParams(Obnevio.RepositoryAccess.Search search)
        {
            var p = new Obnevio.RepositoryAccess.SearchListingSettings();
            p.AddColumn(Obnevio.RepositoryAccess.SystemColumn.EntryCreator);
            p.AddColumn(Obnevio.RepositoryAccess.SystemColumn.EntryCreationTime);
            p.AddColumn(Obnevio.RepositoryAccess.SystemColumn.EntryDocumentId);
            p.AddColumn(Obnevio.RepositoryAccess.SystemColumn.EntryVolume);
            return p;
        }
    }
    /// <summary>
    /// One row of refinement links: the field's display name, then one anchor per value.
    /// </summary>
    class Refiner : WebControl
    {

        public Refiner(string fieldName, Demographic demo, RefinementControl parent)
        {
            // Both the label and the link text are HTML-encoded before being written as literals.
            Controls.Add(new LiteralControl(HttpContext.Current.Server.HtmlEncode(fieldName + ": ")));
            foreach (var entry in demo.Values)
            {
                var anchor = new HtmlAnchor();
                var arg = new RefineArg()
                              {
                                  FieldName = demo.FieldName,
                                  Value = entry.Value,
                              };
                // Each link carries the field and value as JSON. The link targets the parent
                // control, so the parent's RaisePostBackEvent receives the argument.
                string s = HttpContext.Current.Server.HtmlEncode(new JavaScriptSerializer().Serialize(arg));
                anchor.HRef = parent.Page.ClientScript.GetPostBackClientHyperlink(parent, s);
                // Link text looks like "Ann (12)", which is the value followed by its count.
                anchor.Controls.Add(new LiteralControl(HttpContext.Current.Server.HtmlEncode(entry.Value + " (" + entry.Count.ToString() + ")")));
                Controls.Add(anchor);
                Controls.Add(new LiteralControl(" "));
            }
            Controls.Add(new LiteralControl("<br />"));
        }
    }
}
