/*
 * Builds a search form from a compiled search-form XML file, chosen by SearchName and the
 * connection's repository, and starts a search when the form is submitted. CreateChildControls
 * passes the form description to CustomSearchParser, along with SearchFormSubmitted as the submit
 * handler. It also fills an optional sort selector from the file's SortOptions. On a valid
 * submission the parser turns the inputs into a query and a summary. A Search is then created and
 * started, and OnSearchStart receives the query, the summary and the Search. Connection must be
 * set before the child controls are built.
 */
using Obnevio.RepositoryAccess;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;
using System.Xml.XPath;
using Util;
using WLConfigUtility;

namespace WebLinkControls
{
    public class CustomSearch : WebControl
    {
        public CustomSearch()
        {
            // The strings are loaded up front so that error alerts can be localized.
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
        }

        private Internationalizer m_strings;

        private string m_searchName;
        public string SearchName
        {
            get { return m_searchName; }
            set
            {
                m_searchName = value;
                // Assigning the name builds the form if it has not been built yet, and building
                // reads Connection, so set Connection first.
                this.EnsureChildControls();
            }
        }

        private WLConnection m_connection;
        public WLConnection Connection
        {
            get { return m_connection; }
            set { m_connection = value; }
        }

        public event SearchEventHandler OnSearchStart;

        private string m_sortSelectorName;
        private SortSelector m_sortSelector;

        /// <summary>
        /// The selector is resolved lazily: the cached instance is used first; otherwise the ID
        /// kept in view state is looked up with FindControl, so it is found again after a postback.
        /// Returns null when no ID was ever stored.
        /// </summary>
        public SortSelector SortSelector
        {
            get
            {
                if (null == m_sortSelector)
                {
                    if (string.IsNullOrEmpty(m_sortSelectorName))
                    {
                        m_sortSelectorName = (string)ViewState["SortSelector"];
                    }
                    if (!string.IsNullOrEmpty(m_sortSelectorName))
                    {
                        m_sortSelector = (SortSelector)FindControl(m_sortSelectorName);
                        return m_sortSelector;
                    }
                }
                else
                {
                    return m_sortSelector;
                }

                return null;
            }

            set
            {
                if (value == null)
                {
                    m_sortSelector = null;
                    m_sortSelectorName = null;
                }
                else
                {
                    m_sortSelector = value;
                    m_sortSelectorName = m_sortSelector.ID;
                }
                // Only the ID goes into view state; the instance is found again on the next
                // request.
                ViewState["SortSelector"] = m_sortSelectorName;
            }
        }

        public string RepositoryName
        {
            get
            {
                // Requires Connection and its Session to be set.
                return Connection.Session.Repository.Name;
            }
        }

        /// <summary>
        /// Builds the search form
        /// </summary>
        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            // This needs to happen in CreateChildControls because parsing server controls requires the Page and in OnInit
            // the page is not yet known, since this is a databound control.
            CustomSearchParser csp = new CustomSearchParser(this.Page, Connection.Session);

            csp.BuildSearchForm(GetSearchInfo(), this, SearchFormSubmitted);

            // The parser reports the sort selector it placed in the form, if there is one.
            SortSelector sortSelector = csp.GetSortSelector();
            if (sortSelector != null)
            {
                // Assigned through the property so that the selector's ID is saved to view state.
                SortSelector = sortSelector;

                //set the options, if not set already
                if (!sortSelector.HasOptions)
                {
                    string defaultName = "";
                    List<string> options = new List<string>();
                    // The options come from the same compiled file that GetSearchInfo reads; here
                    // it is loaded as an XmlDocument to reach the SortOptions element.
                    WLConfigUtility.CustomizationHelper ch = new WLConfigUtility.CustomizationHelper(WLConnectionManager.GetAccountId(RepositoryName),
                        WLConfigHelper.UseWebStorage, Connection != null ? Connection.VdirName : string.Empty);
                    string compiledFilePath = ch.GetSearchFormsCompiledFile(RepositoryName, m_searchName);
                    XmlDocument doc = new XmlDocument();
                    doc.Load(compiledFilePath);
                    
                    // get the sort options of the search form
                    XmlNode xmlNode = doc.SelectSingleNode("/Weblink.SearchForm/SearchForm/SortOptions");
                    if (xmlNode != null)
                    {
                        // Default names the option to preselect. The text of each SortOption child
                        // becomes one option, in file order, and other children are skipped.
                        defaultName = XmlConfigHelper.GetAttributeValue(xmlNode, "Default");
                        foreach (XmlNode child in xmlNode.ChildNodes)
                        {
                            if (child.Name == "SortOption")
                            {
                                options.Add(child.InnerText);
                            }
                        }
                    }
                    // SetOptions is called even with an empty list when the file has no
                    // SortOptions.
                    sortSelector.SetOptions(options);
                    if (!String.IsNullOrEmpty(defaultName))
                    {
                        sortSelector.Value = defaultName;
                    }
                }
            }
        }

        /// <summary>
        /// Resolves the compiled file for this repository and SearchName, and returns a navigator
        /// positioned on the SearchForm child of the root, with whitespace preserved. The navigator
        /// remains usable after the reader closes because XPathDocument holds the whole document in
        /// memory.
        /// </summary>
        private XPathNavigator GetSearchInfo()
        {
            WLConfigUtility.CustomizationHelper ch = new WLConfigUtility.CustomizationHelper(WLConnectionManager.GetAccountId(RepositoryName), WLConfigHelper.UseWebStorage, Connection != null ? Connection.VdirName : string.Empty);
            string compiledFilePath = ch.GetSearchFormsCompiledFile(RepositoryName, m_searchName);
            using (XmlReader xmlRdr = XmlReader.Create(compiledFilePath))
            {
                var myDoc = new XPathDocument(xmlRdr, XmlSpace.Preserve);
                var navigator = myDoc.CreateNavigator();

                XPathNodeIterator xni = navigator.Select("/Weblink.SearchForm/SearchForm");
                if (xni.MoveNext())
                {
                    return xni.Current; // We only want the value corresponding to the Weblink.SearchForm element's child SearchForm, that is SearchForm in the XPath
                }
            }

            //Error out otherwise as the caller expects a valid XPathNavigator to use
            throw new Exception("Can't find configuration for search type " + this.m_searchName);
        }

        private void SearchFormSubmitted(object sender, System.EventArgs ea)
        {
            // Nothing happens unless every validator on the page passed.
            if (Page.IsValid)
            {
                var searchFormConfigInfoNavigator = GetSearchInfo();
                CustomSearchParser csp = new CustomSearchParser(this.Page, this.m_connection.Session);
                // The query and the readable summary are both derived from the same form
                // description and the posted control values.
                string S1 = csp.GetSearchQuery(searchFormConfigInfoNavigator, this);
                string summary = csp.GetSearchSummary(searchFormConfigInfoNavigator, this);
                // An empty query starts no search and reports nothing.
                if (!String.IsNullOrEmpty(S1))
                {
                    WLConfigUtility.Logger.WriteLogEntry("Search query: " + S1, WLLogLevel.Debug);

                    try
                    {
                        Search S = SearchHelper.CreateSearchObject(this.m_connection.Session, S1);
                        // The search is started before OnSearchStart fires, so listeners receive
                        // one that BeginRun has already begun.
                        S.BeginRun(true);

                        if (OnSearchStart != null)
                        {
                            OnSearchStart(this, new SearchEventArgs(S1, S, summary));
                        }
                    }
                    catch (ObnevioRepositoryException lfe)
                    {
                        // Repository errors get a localized message, and the alert runs after a
                        // 250 ms browser timeout. The doubled braces in the format string produce
                        // literal braces.
                        string errLit = "alert('" + ObnevioRepositoryExceptions.GetLocalizedMessage(lfe, m_strings).JSEscape() + "');";
                        string errScript = string.Format("<script>setTimeout(function() {{ {0} }}, 250);</script>", errLit);
                        this.Controls.Add(new LiteralControl(errScript));

                        WLConfigUtility.Logger.WriteLogEntry(lfe, WLLogLevel.Error);
                    }
                    catch (Exception e)
                    {
                        // Any other failure shows its raw message in the same way and is logged.
                        string errLit = "alert('" + e.Message.JSEscape() + "');";
                        string errScript = string.Format("<script>setTimeout(function() {{ {0} }}, 250);</script>", errLit);
                        this.Controls.Add(new LiteralControl(errScript));

                        WLConfigUtility.Logger.WriteLogEntry(e, WLLogLevel.Error);
                    }
                }
            }
        }
    }

    public sealed class SearchEventArgs : EventArgs
    {
        /// <summary>
        /// Set once by the constructor; Search is the object that CustomSearch has already started.
        /// </summary>
        public readonly string Query;
        public readonly Search Search;
        public readonly string Summary;


        public SearchEventArgs(string query, Search search, string summary)
        {
            this.Query = query;
            this.Search = search;
            this.Summary = summary;
        }
    };
}
