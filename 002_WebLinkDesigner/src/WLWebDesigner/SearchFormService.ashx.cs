/*
 * Serves the search-form designer. It loads a stored search form's designer XML into a
 * SearchFormInfo for editing, and it rebuilds that XML from an edited SearchFormInfo, then saves
 * and compiles it. LoadSearchForm uses the table parser (ParseTableCellToElement,
 * ParseFormElement) when the form has a Version, and ParseOldDesignerXml otherwise, which flattens
 * older layouts into label/input pairs. SaveSearchForm writes elements, the constraint tree
 * (GenerateSearchConstraintsXml), sort strings (saveSortOptions), buttons and summary under fixed
 * XPath nodes, then relinks any bookmark to the form. The repository lookups share one error
 * pattern: log, set HTTP 500, and report "BADLOGIN" or the exception message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Xml;
using Obnevio.RepositoryAccess;
using Obnevio.WebLink.AccountService;
using Obnevio.WebLink.DataService;
using Obnevio.WebLink.Resources;
using WebLinkControls;
using WLConfigUtility;
using WLControls;
using WLWebDesigner.HttpHandlers;

namespace WLWebDesigner
{
    using Util = global::Util.StringExtensions;
    /// <summary>
    /// Public methods tagged WLWebMethod take plain names and return data objects. The internal
    /// methods do the XML conversion in both directions, and loading and saving share them, so a
    /// format change in one direction must be matched in the other.
    /// </summary>
    public class SearchFormService : BaseIHttpHandlerClass
    {
        /// <summary>
        /// Resolves the caller's virtual directory, picks the form by ID from the repository's form
        /// list, loads its details and converts it with LoadSearchForm. If this method throws, the
        /// error is logged and an empty SearchFormInfo is returned. LoadSearchForm catches its own
        /// failures and returns null, which this method passes on unchanged.
        /// </summary>
        [WLWebMethod]
        public SearchFormInfo GetSearchForm(String vdirName, String repoName, String searchFormId)
        {
            SearchFormInfo sf = new SearchFormInfo();
            try
            {
                String acct = GetAccountId();
                WLConfigHelper cHelper = WLConfigHelper.GetConfiguration(GetAccountId());
                WLVirtualDirectory vdir;
                cHelper.TryGetWLVirtualDirectory(vdirName, out vdir);
                // The account ID is set on the directory before its listings are read.
                // SaveSearchForm and GenerateFormID use the same order.
                vdir.AccountId = acct;
                SearchFormListing searchFormListing = vdir.SearchFormListing;
                // The repository's form collection is indexed by the requested ID. Anything thrown
                // here or by LoadInformation falls to the catch below, and the empty result is
                // returned.
                WLSearchForm searchForm = searchFormListing.GetRepositorySearchForms(repoName)[searchFormId];
                // LoadInformation runs before LoadSearchForm reads SearchName, Description,
                // Version and the designer path from the form.
                searchForm.LoadInformation();
                return LoadSearchForm(vdirName, repoName, searchForm);
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
            return sf;
        }

        /// <summary>
        /// Builds a new designer XML document from the edited form, then saves, registers and
        /// compiles it. When preview is false, the ID is regenerated from the form name so it stays
        /// unique among the other forms, and a changed ID replaces the old form. When preview is
        /// true, the submitted ID is kept and a preview URL is returned. A name that clashes with
        /// another form returns early, with "err:" and a localized message in previewUrl and
        /// nothing written.
        /// </summary>
        [WLWebMethod]
        public SavedSearchFormData SaveSearchForm(String vdirName, String repoName, SearchFormInfo searchForm, Boolean preview)
        {
            SavedSearchFormData ssf = new SavedSearchFormData();
            String acct = GetAccountId();
            WLConfigHelper cHelper = WLConfigHelper.GetConfiguration(acct);
            WLVirtualDirectory vdir;
            cHelper.TryGetWLVirtualDirectory(vdirName, out vdir);
            vdir.AccountId = acct;
            SearchFormListing searchFormListing = vdir.SearchFormListing;
            RepositorySearchForms searchForms = searchFormListing.GetRepositorySearchForms(repoName);
            ICollection<String> ids = searchForms.GetSearchIDs();

            // Starts as the submitted ID and changes only in the non-preview branch below.
            String searchFormID = searchForm.id;

            // If the search form ID is already taken, generate a new ID
            bool idChanged = false;
            if (!preview)
            {
                // The form's own current ID is excluded, so an unchanged name keeps its ID.
                // Example: ids {TaxForms, Other} and form "Tax Forms" with id "TaxForms" gives
                // restricted {Other}; GenerateID returns "TaxForms" and idChanged stays false.
                // Renaming that form to "Other" yields "Other1" and idChanged becomes true.
                List<string> restrictedIDs = ids.Where(id => id != searchForm.id).ToList<string>();
                searchFormID = GenerateID(restrictedIDs, searchForm.name);
                if (searchForm.id != searchFormID)
                {
                    idChanged = true;
                }
                ssf.searchFormId = searchFormID;
                // The listing is fetched again. The loop below still walks the ids taken earlier
                // and looks each one up in this listing.
                searchForms = searchFormListing.GetRepositorySearchForms(repoName);
            }

            foreach (String id in ids)
            {
                WLSearchForm s = searchForms[id];
                // Skips the new ID, the submitted ID and every form whose SearchName differs. The
                // first other form with exactly the same name (an ordinal, case-sensitive
                // comparison) ends the save. In preview both IDs are the same, so only the form
                // itself is skipped.
                if (String.Equals(searchFormID, id) || String.Equals(searchForm.id, id) || !String.Equals(s.SearchName, searchForm.name))
                {
                    continue;
                }
                else
                {
                    // The "err:" prefix in previewUrl carries the failure back to the caller.
                    // searchFormId may already hold the generated ID at this point.
                    ssf.previewUrl = "err:" + StringTable.GetString("DUPLICATE_SEARCH_FORM_NAME");
                    return ssf;
                }
            }

            // Loop through bookmark list, find reference to search form.
            WLBookmark currBookmark = null;
            BookmarkConfiguration bookmarkConfigurationListing = vdir.BookmarkConfiguration;
            RepositoryBookmarks bookmarksForRepo = bookmarkConfigurationListing.GetRepositoryBookmarks(repoName);
            // Finds the first search-form bookmark whose Link is the submitted ID, which is the ID
            // before any change. It is relinked only after the compile at the end.
            for (int i = 0; i < bookmarksForRepo.Count; i++)
            {
                WLBookmark w = (WLBookmark)bookmarksForRepo[i];
                if (w.BookmarkType == WLBookmark.BOOKMARK_TYPE.Searchform && w.Link == searchForm.id)
                {
                    currBookmark = w;
                    break;
                }
            }

            // Create search form XmlDoc
            CustomizationHelper customer = new CustomizationHelper(acct, WLConfigHelper.UseWebStorage, vdirName);
            WLSearchForm newSearchForm = new WLSearchForm(repoName, "", customer);
            newSearchForm.SearchName = searchForm.name;
            newSearchForm.Description = searchForm.description;
            newSearchForm.ID = searchFormID;
            // Any non-empty Version makes LoadSearchForm use the table parser, so forms saved here
            // always reload through ParseTableCellToElement, not ParseOldDesignerXml.
            newSearchForm.Version = "10";
            XmlDocument xmldoc = newSearchForm.GenerateBaseDesignerXml();

            // The flat element array is laid out as a two-column table with Length / 2 rows. For
            // example, six elements give three rows of two, which fits the label-then-input pairs
            // that ParseOldDesignerXml produces.
            FormElementTable table = new FormElementTable(searchForm.formElements.Length / 2, 2, searchForm.formElements);
            XmlNode tableNode = table.GenerateXml(xmldoc);
            // These XPath paths must exist in the document from GenerateBaseDesignerXml.
            // LoadSearchForm reads the table back from the same SearchFormElements node.
            XmlNode formNode = xmldoc.SelectSingleNode("/Weblink.SearchFormDesigner/SearchForm/SearchFormElements");
            formNode.AppendChild(tableNode);

            XmlNode constraintsNode = xmldoc.SelectSingleNode("/Weblink.SearchFormDesigner/SearchForm/SearchConstraints");
            // The join value is written as given. On load, only "And" in any letter case is kept,
            // and any other value reads back as Or.
            XmlConfigHelper.AddAttribute(xmldoc, constraintsNode, "Join", searchForm.constraintJoinType);
            // Each top-level constraint becomes one child element of SearchConstraints, and its
            // children are written recursively inside it.
            foreach (ConstraintTreeNode constraint in searchForm.constraints)
            {
                XmlNode constraintNode = GenerateSearchConstraintsXml(xmldoc, constraint);
                constraintsNode.AppendChild(constraintNode);
            }

            // The sort selector is added only when at least one sort option exists. It follows the
            // table inside SearchFormElements and comes before the buttons.
            if (searchForm.sortOptions.Length > 0)
            {
                XmlNode elmSortSelector = xmldoc.CreateNode(XmlNodeType.Element, "FormElementSortSelector", "");
                XmlConfigHelper.AddAttribute(xmldoc, elmSortSelector, "Label", "SORT_BY");
                formNode.AppendChild(elmSortSelector);
            }

            // Submit and Reset buttons are appended on every save, after the table and any sort
            // selector. The table parser reads only the first FormElementTable, so on reload these
            // buttons do not come back as form elements.
            XmlNode submitBtnNode = xmldoc.CreateNode(XmlNodeType.Element, "FormElementButton", "");
            XmlConfigHelper.AddAttribute(xmldoc, submitBtnNode, "Action", "Submit");
            submitBtnNode.InnerText = "Submit";
            formNode.AppendChild(submitBtnNode);

            XmlNode resetBtnNode = xmldoc.CreateNode(XmlNodeType.Element, "FormElementButton", "");
            XmlConfigHelper.AddAttribute(xmldoc, resetBtnNode, "Action", "Reset");
            resetBtnNode.InnerText = "Reset";
            formNode.AppendChild(resetBtnNode);

            XmlNode summaryNode = xmldoc.SelectSingleNode("/Weblink.SearchFormDesigner/SearchForm/Summary");
            summaryNode.InnerText = searchForm.summary;

            // saveSortOptions returns a pair: index 0 holds the stored option strings, and index 1
            // holds the default string, which is empty when no option is flagged.
            object[] saveSortResult = saveSortOptions(searchForm.sortOptions);
            string[] sortOptions = (string[])saveSortResult[0];
            XmlNode sortOptionsNode = xmldoc.SelectSingleNode("/Weblink.SearchFormDesigner/SearchForm/SortOptions");
            String defaultSort = (String)saveSortResult[1];
            // The Default attribute is written only when non-empty. LoadSearchForm treats a
            // missing attribute as "no default".
            if (defaultSort.Length > 0)
            {
                XmlConfigHelper.AddAttribute(xmldoc, sortOptionsNode, "Default", defaultSort);
            }
            foreach (string option in sortOptions)
            {
                XmlNode optionNode = XmlConfigHelper.AddNode(xmldoc, sortOptionsNode, "SortOption");
                optionNode.InnerText = option;
            }

            try
            {
                // Preview sets previewUrl and flags the new form, and the flag makes the
                // registration below use a "Preview_" key. If building the URL throws, the error
                // is logged, the preview flag stays unset, and the save continues under the plain
                // ID.
                if (preview)
                {
                    ssf.previewUrl = GetQueryStringParams(vdirName, repoName, -1);
                    newSearchForm.preview = true;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }

            newSearchForm.HasDesigner = true;
            newSearchForm.HasCompiledFile = true;
            String filename = newSearchForm.GetDesignerPath();

            // Delete the old files
            if (idChanged)
            {
                searchForms.DeleteForm(searchForm.id);
            }

            // The file is written first, then registered under the repository and the ID
            // ("Preview_" + ID in preview), then compiled from newSearchForm.
            xmldoc.Save(filename);
            customer.SetSearchFormsDesignerFile(filename, repoName, (newSearchForm.preview ? "Preview_" : "") + newSearchForm.ID);
            SearchFormCompiler compiledSearchForm = new SearchFormCompiler(newSearchForm);
            compiledSearchForm.Compile();

            // Changes to the bookmark must occur AFTER the Xml file has been customized and compiled.
            // This is because the ID of the form needs to be updated in order to write the bookmark to file.
            // Modifying the ID before the customization has occurred would cause compile errors since the
            // filenames would not match up. This is not an issue for the initial save because there would be
            // no search form the bookmark was initially linked to.
            if (currBookmark != null)
            {
                currBookmark.Link = newSearchForm.ID;
                vdir.SaveBookmarkConfiguration(bookmarkConfigurationListing);
            }

            return ssf;
        }

        /// <summary>
        /// Turns each sort option into its stored string, in input order, one per option. Basic and
        /// RecordManagement options store their column number as decimal text, and all others store
        /// "f" followed by the display name. Example: a Basic option for column 3 becomes "3", and
        /// a field option "Amount" becomes "fAmount". When several options are flagged as default,
        /// the last one wins. LoadSearchForm parses these strings back, so both must change
        /// together.
        /// </summary>
        internal object[] saveSortOptions(SortOption[] sortOptions)
        {
            string defaultSort = "";
            string[] returnOptions = new string[sortOptions.Length];
            int index = 0;
            foreach (SortOption sortOption in sortOptions)
            {
                if (sortOption.type == SortOptionType.Basic || sortOption.type == SortOptionType.RecordManagement)
                {
                    returnOptions[index] = sortOption.columnNumber.ToString();
                    if (sortOption.s_default)
                    {
                        defaultSort = returnOptions[index];
                    }
                }
                else
                {
                    returnOptions[index] = "f" + sortOption.displayName;
                    if (sortOption.s_default)
                    {
                        defaultSort = returnOptions[index];
                    }
                }
                index++;
            }

            return new object[] { returnOptions, defaultSort };
        }

        /// <summary>
        /// Returns the ID GenerateID produces for searchName against all existing IDs of the
        /// repository's forms. Unlike SaveSearchForm, no ID is excluded, so a form's own current ID
        /// counts as taken here.
        /// </summary>
        [WLWebMethod]
        public String GenerateFormID(String vdirName, String repoName, String searchName)
        {
            String acct = GetAccountId();
            WLConfigHelper cHelper = WLConfigHelper.GetConfiguration(acct);
            WLVirtualDirectory vdir;
            cHelper.TryGetWLVirtualDirectory(vdirName, out vdir);
            vdir.AccountId = acct;
            SearchFormListing searchFormListing = vdir.SearchFormListing;
            RepositorySearchForms searchForms = searchFormListing.GetRepositorySearchForms(repoName);
            ICollection<String> ids = searchForms.GetSearchIDs();
            CustomizationHelper customer = new CustomizationHelper(acct, WLConfigHelper.UseWebStorage, vdirName);
            WLSearchForm searchForm = new WLSearchForm(repoName, "", customer);
            return GenerateID(ids, searchName);
        }

        /// <summary>
        /// Dispatches on the exact runtime type. Only FormElementText and FormElementInput produce
        /// a node, and any other type, including a subclass of either, returns null.
        /// </summary>
        internal static XmlNode GenerateXml(XmlDocument xmldoc, i_FormElement formElement)
        {
            XmlNode retNode = null;
            if (formElement.GetType() == typeof(FormElementText))
            {
                retNode = ((FormElementText)(object)formElement).GenerateXml(xmldoc);
            }
            else if (formElement.GetType() == typeof(FormElementInput))
            {
                retNode = ((FormElementInput)(object)formElement).GenerateXml(xmldoc);
            }
            return retNode;
        }

        /// <summary>
        /// Converts a stored WLSearchForm into the designer's SearchFormInfo: name, description and
        /// ID, then the form elements, the constraint tree, the sort options and the summary, all
        /// read from the designer XML file. Any exception, such as an unreadable file, is logged
        /// and the method returns null.
        /// </summary>
        internal SearchFormInfo LoadSearchForm(String vdirName, String repoName, WLSearchForm searchForm)
        {
            try
            {
                SearchFormInfo sfi = new SearchFormInfo();
                sfi.name = searchForm.SearchName;
                sfi.description = searchForm.Description;
                sfi.id = searchForm.ID;

                // Any non-empty Version marks the table-based format; SaveSearchForm always writes
                // "10".
                if (!String.IsNullOrEmpty(searchForm.Version))
                {
                    sfi.usedNewDesigner = true;
                }
                XmlDocument xmldoc = new XmlDocument();
                xmldoc.Load(searchForm.GetDesignerPath());
                // parse the form elements

                if (sfi.usedNewDesigner)
                {
                    List<FormElement> formElements = new List<FormElement>();

                    // Table loop
                    // Assumes a table is already defined. This version of
                    // the designer only supports table designs.
                    XmlNodeList formElementCollection = xmldoc.SelectNodes("Weblink.SearchFormDesigner/SearchForm/SearchFormElements/FormElementTable");
                    // Only the first FormElementTable is read, row by row and cell by cell. With
                    // no table, formElements is an empty array. Cells that yield null (empty or
                    // failing) are skipped.
                    if (formElementCollection.Count > 0)
                    {
                        foreach (XmlNode row in formElementCollection[0].SelectNodes("TableRow"))
                        {
                            foreach (XmlNode cell in row.SelectNodes("TableCell"))
                            {
                                FormElement newElement = ParseTableCellToElement(cell);
                                if (newElement != null)
                                {
                                    formElements.Add(newElement);
                                }

                            }
                        }
                    }
                    sfi.formElements = formElements.ToArray();
                }
                else
                {
                    // The older format parse gets a repository connection when one can be made. If
                    // the connection throws or reports it is not connected, session stays null and
                    // ParseOldDesignerXml still runs with null.
                    WLConnection session = null;
                    try
                    {
                        session = this.GetConnection(vdirName, repoName, -1);
                        if (session != null)
                        {
                            if (!session.IsConnected())
                            {
                                session = null;
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                    }
                    sfi.formElements = ParseOldDesignerXml(xmldoc, session);
                }
                // parse the constraints
                List<ConstraintTreeNode> constraints = new List<ConstraintTreeNode>();
                XmlNode constraintsNode = xmldoc.SelectSingleNode("Weblink.SearchFormDesigner/SearchForm/SearchConstraints");
                // Without a SearchConstraints node, constraints is an empty array and
                // constraintJoinType keeps its initial value. With the node, "And" in any letter
                // case gives "And", and a missing or other Join value gives "Or".
                if (constraintsNode != null)
                {
                    XmlAttribute joinAttr = constraintsNode.Attributes["Join"];
                    if (joinAttr != null && joinAttr.Value.Equals(ConstraintJoinType.And.ToString(), StringComparison.InvariantCultureIgnoreCase))
                    {
                        sfi.constraintJoinType = ConstraintJoinType.And.ToString();
                    }else
                    {
                        sfi.constraintJoinType = ConstraintJoinType.Or.ToString();
                    }
                    // Every child node becomes one top-level ConstraintTreeNode, with its subtree
                    // parsed recursively by ParseConstraint.
                    foreach (XmlNode constraintNode in constraintsNode.ChildNodes)
                    {
                        ConstraintTreeNode constraint = ParseConstraint(constraintNode);
                        if (constraint != null)
                        {
                            constraints.Add(constraint);
                        }
                    }
                }
                sfi.constraints = constraints.ToArray();
                // parse sort options
                XmlNode sortOptionsNode = xmldoc.SelectSingleNode("/Weblink.SearchFormDesigner/SearchForm/SortOptions");
                // The SortOptions node is expected here. If it is absent, this call throws and the
                // outer catch makes the whole load return null.
                XmlNodeList sortOptionListing = sortOptionsNode.SelectNodes("SortOption");
                string sortDefault = "";
                try
                {
                    // A missing Default attribute makes the indexer yield null, and reading Value
                    // then throws. The exception is swallowed and sortDefault stays empty, so no
                    // option is flagged.
                    sortDefault = sortOptionsNode.Attributes["Default"].Value;
                }
                catch (Exception) { } // no default found


                List<SortOption> sortOptions = new List<SortOption>();
                Internationalizer i = new Internationalizer();
                i.LoadStrings();
                foreach (XmlNode option in sortOptionListing)
                {
                    SortOption sortOption = new SortOption();

                    String val = option.InnerText;
                    // The default is matched by exact string equality with the stored option text.
                    if (sortDefault != null && val == sortDefault)
                    {
                        sortOption.s_default = true;
                    }
                    // An "f" prefix marks a field sort, and the name is the rest of the text
                    // ("fAmount" gives "Amount"). Any other text goes through Enum.Parse, which
                    // accepts the numeric text saveSortOptions writes. Such options always come
                    // back as Basic, even if saved as RecordManagement, because only the number is
                    // stored.
                    if (val.StartsWith("f"))
                    {
                        sortOption.displayName = val.Substring(1);
                        sortOption.type = SortOptionType.Field;
                    }
                    else
                    {
                        SystemColumn systemCol = (SystemColumn)Enum.Parse(typeof(SystemColumn), option.InnerText);
                        sortOption.displayName = i.GetString(ColumnDefs.getKey(systemCol));
                        sortOption.columnNumber = (int)systemCol;
                        sortOption.type = SortOptionType.Basic;
                    }
                    // An option whose display name is null or empty, such as a bare "f", is
                    // dropped.
                    if (!String.IsNullOrEmpty(sortOption.displayName))
                    {
                        sortOptions.Add(sortOption);
                    }
                }
                sfi.sortOptions = sortOptions.ToArray();

                XmlNode summaryNode = xmldoc.SelectSingleNode("/Weblink.SearchFormDesigner/SearchForm/Summary");

                if (summaryNode != null)
                {
                    sfi.summary = summaryNode.InnerText;
                }

                return sfi;
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                return null;
            }
        }

        /// <summary>
        /// Reads only the first child node of a table cell. An empty cell returns null. A parse
        /// failure is logged and returns null, so one bad cell does not stop the remaining cells.
        /// </summary>
        internal FormElement ParseTableCellToElement(XmlNode cell)
        {
            try
            {
                XmlNodeList cellChildren = cell.ChildNodes;
                if (cellChildren.Count == 0)
                {
                    return null;
                }
                XmlNode elmNode = cellChildren[0];
                FormElement elm = ParseFormElement(elmNode);
                return elm;
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                return null;
            }
        }

        /// <summary>
        /// Builds a FormElement from a FormElementText or FormElementInput node. A node with any
        /// other name returns a FormElement with all defaults. For inputs, BindType, BindValue and
        /// InputType must be present, or reading them throws to the caller. Width, MinLength and
        /// MaxLength default to 0 when absent and throw on non-numeric text. The three flags use
        /// Util.GetBooleanValue with false as the fallback.
        /// </summary>
        internal FormElement ParseFormElement(XmlNode elmNode)
        {
            FormElement formElement = new FormElement();
            if (String.Equals(elmNode.Name, "FormElementText"))
            {
                formElement.type = FormElementType.FormElementText;
                formElement.label = elmNode.InnerText;
                //attributes
                if (elmNode.Attributes["CssClass"] != null)
                {
                    formElement.cssClass = elmNode.Attributes["CssClass"].Value;
                }
                if (elmNode.Attributes["CssStyle"] != null)
                {
                    formElement.cssStyle = elmNode.Attributes["CssStyle"].Value;
                }
                if (elmNode.Attributes["For"] != null)
                {
                    formElement.labelFor = elmNode.Attributes["For"].Value;
                }
            }
            else if (String.Equals(elmNode.Name, "FormElementInput"))
            {
                formElement.type = FormElementType.FormElementInput;
                formElement.BindType = elmNode.Attributes["BindType"].Value;
                formElement.BindValue = elmNode.Attributes["BindValue"].Value;
                formElement.InputType = elmNode.Attributes["InputType"].Value;

                if (elmNode.Attributes["CssClass"] != null)
                {
                    formElement.cssClass = elmNode.Attributes["CssClass"].Value;
                }

                if (elmNode.Attributes["CssStyle"] != null)
                {
                    formElement.cssStyle = elmNode.Attributes["CssStyle"].Value;
                }

                formElement.width = elmNode.Attributes["Width"] != null ? Int32.Parse(elmNode.Attributes["Width"].Value) : 0;
                formElement.minLength = elmNode.Attributes["MinLength"] != null ? Int32.Parse(elmNode.Attributes["MinLength"].Value) : 0;
                formElement.maxLength = elmNode.Attributes["MaxLength"] != null ? Int32.Parse(elmNode.Attributes["MaxLength"].Value) : 0;
                formElement.matchWholeWord = elmNode.Attributes["MatchWholeWord"] != null ? Util.GetBooleanValue(elmNode.Attributes["MatchWholeWord"].Value, false) : false;
                formElement.useWildcards = elmNode.Attributes["UseWildcards"] != null ? Util.GetBooleanValue(elmNode.Attributes["UseWildcards"].Value, false) : false;
                formElement.required = elmNode.Attributes["Required"] != null ? Util.GetBooleanValue(elmNode.Attributes["Required"].Value, false) : false;

                //List
                XmlNode listNode = elmNode.SelectSingleNode("List");
                // When Definition is "Default", UseCustomList is false and customList is an empty
                // array. Any other Definition value reads ListItem children as text/value pairs,
                // and each ListItem must carry a Value attribute. The Input attribute is read in
                // both branches and must be present.
                if (listNode != null && listNode.Attributes["Definition"] != null)
                {
                    if (listNode.Attributes["Definition"].Value == "Default")
                    {
                        formElement.UseCustomList = false;
                        formElement.listDisplayType = listNode.Attributes["Input"].Value;
                        formElement.customList = new ListOption[0];
                    }
                    else
                    {
                        formElement.UseCustomList = true;
                        XmlNodeList itemsNode = listNode.SelectNodes("ListItem");
                        List<ListOption> listItems = new List<ListOption>();
                        foreach (XmlNode item in itemsNode)
                        {
                            ListOption newItem = new ListOption()
                            {
                                text = item.InnerText,
                                value = item.Attributes["Value"].Value
                            };
                            listItems.Add(newItem);
                        }
                        formElement.customList = listItems.ToArray();
                        formElement.listDisplayType = listNode.Attributes["Input"].Value;
                    }
                }

                //Defaults
                XmlNode defaultNode = elmNode.SelectSingleNode("Default");
                if (defaultNode != null)
                {
                    // DateRange and TimeRange inputs keep Begin and End defaults in placeholder
                    // and placeholder2, and either may be absent. Every other input type reads the
                    // Value attribute into placeholder, which must exist whenever a Default node
                    // exists.
                    if (formElement.InputType == "DateRange" || formElement.InputType == "TimeRange")
                    {
                        if (defaultNode.Attributes["Begin"] != null)
                        {
                            formElement.placeholder = defaultNode.Attributes["Begin"].Value;
                        }
                        if (defaultNode.Attributes["End"] != null)
                        {
                            formElement.placeholder2 = defaultNode.Attributes["End"].Value;
                        }
                    }
                    else
                    {
                        formElement.placeholder= defaultNode.Attributes["Value"].Value;
                    }
                }
            }
            return formElement;
        }

        /// <summary>
        /// Flattens an older-format layout into the label/input sequence the table designer uses.
        /// The first pass collects text and input elements in document order, descending into
        /// tables. The second pass emits each input right after a label. That label is the text
        /// whose For matches the input's BindValue, or else an earlier unbound text whose wording
        /// matches GenerateLabelForInput (ignoring case), which is then bound. Failing both, a new
        /// label is created. Errors are logged and the labels gathered so far are returned.
        /// </summary>
        internal FormElement[] ParseOldDesignerXml(XmlDocument xmldoc, WLConnection conn)
        {
            List<FormElement> labels = new List<FormElement>();
            List<FormElement> inputs = new List<FormElement>();
            try
            {
                // Without a SearchFormElements node this throws, the catch logs it, and an empty
                // array is returned.
                XmlNodeList formNodeCollection = xmldoc.SelectSingleNode("Weblink.SearchFormDesigner/SearchForm/SearchFormElements").ChildNodes;
                foreach (XmlNode node in formNodeCollection)
                {
                    List<FormElement> parsedElms = ParseOldFormElement(node, conn);
                    if (parsedElms != null)
                    {
                        inputs.AddRange(parsedElms);
                    }
                }
                foreach (FormElement elm in inputs)
                {
                    if (elm.type == FormElementType.FormElementText)
                    {
                        bool addLabel = false;
                        // A text bound to an existing input is skipped on its own turn, because
                        // the second branch emits it next to that input. Unbound texts, and texts
                        // bound to no input, are kept in place.
                        if (!String.IsNullOrEmpty(elm.labelFor))
                        {
                            foreach (FormElement input in inputs)
                            {
                                if (input.type == FormElementType.FormElementInput)
                                {
                                    if (elm.labelFor == input.BindValue)
                                    {
                                        addLabel = true;
                                        break;
                                    }
                                }
                            }
                        }
                        if (!addLabel)
                        {
                            labels.Add(elm);
                        }
                    }
                    else if (elm.type == FormElementType.FormElementInput)
                    {
                        // Example: texts and inputs [Text "Name" For="x", Input BindValue="x",
                        // Input BindType=QuickSearch BindValue="q"] give [Text "Name", Input x,
                        // new Text (QUICK_SEARCH string) For="q", Input q]. Four elements result,
                        // so every input gets a label and the count stays even for the two-column
                        // table.
                        String labelString = GenerateLabelForInput(elm.BindType, elm.BindValue);
                        bool addInput = false;
                        foreach (FormElement text in inputs)
                        {
                            if (text.type == FormElementType.FormElementText && text.labelFor == elm.BindValue)
                            {
                                labels.Add(text);
                                labels.Add(elm);
                                addInput = true;
                                break;
                            }
                        }
                        if (!addInput)
                        {
                            foreach (FormElement input in labels)
                            {
                                // Binding an earlier unbound label here sets its labelFor in
                                // place, so the input is appended after the label's existing
                                // position rather than directly after it.
                                if (String.IsNullOrEmpty(input.labelFor) && input.type == FormElementType.FormElementText && input.label.Equals(labelString, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    input.labelFor = elm.BindValue;
                                    labels.Add(elm);
                                    addInput = true;
                                    break;
                                }
                            }
                        }
                        if (!addInput)
                        {
                            FormElement newLabel = new FormElement();
                            newLabel.type = FormElementType.FormElementText;
                            newLabel.labelFor = elm.BindValue;
                            newLabel.label = labelString;
                            labels.Add(newLabel);
                            labels.Add(elm);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
            return labels.ToArray();
        }

        /// <summary>
        /// Text and input nodes become a one-element list. A table recurses into every child of
        /// every cell and gathers the results in order. Break, button, sort-selector and any other
        /// node, including whitespace or comment nodes, return null, which callers skip. An
        /// exception is logged, and the elements collected before it are returned.
        /// </summary>
        internal List<FormElement> ParseOldFormElement(XmlNode node, WLConnection conn)
        {
            List<FormElement> elements = new List<FormElement>();
            try
            {
                String nodeName = node.Name;                
                switch (nodeName)
                {
                    case "FormElementText":
                        elements.Add(ParseFormElement(node));
                        break;

                    case "FormElementInput":
                        elements.Add(ParseFormElement(node));
                        break;

                    case "FormElementTable":
                        foreach (XmlNode row in node.SelectNodes("TableRow"))
                        {
                            foreach (XmlNode cell in row.SelectNodes("TableCell"))
                            {
                                foreach (XmlNode childNode in cell.ChildNodes)
                                {
                                    List<FormElement> parsedElms = ParseOldFormElement(childNode, conn);
                                    if (parsedElms != null)
                                    {
                                        elements.AddRange(parsedElms);
                                    }
                                }
                            }
                        }
                        break;
                    case "FormElementBreak": //fall through
                    case "FormElementButton": //fall through
                    case "FormElementSortSelector": // fall through
                    default:
                        return null;
                }
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry("Error parsing pre-10 search form", WLLogLevel.ERROR);
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
            }
            return elements;
        }

        /// <summary>
        /// Starts from bindValue and replaces it only for recognized bind types. If bindType does
        /// not parse, bindValue itself is the label. For a BasicSearchDropdownList, only parsed
        /// values 1 through 20 take a string-table label keyed "BasicSearchType_" + bindValue.
        /// ObnevioExpression and QuickSearch use fixed string-table entries.
        /// </summary>
        internal String GenerateLabelForInput(String bindType, String bindValue)
        {
            String label = bindValue;
            BindType type = new BindType();
            // if this is the switch for the BasicSearch Types
            if (Enum.TryParse(bindType, out type))
            {
                switch (type)
                {
                    case BindType.BasicSearchDropdownList:
                        BasicSearchType bst = new BasicSearchType();
                        if (Enum.TryParse(bindValue, out bst))
                        {
                            if ((int)bst > 0 && (int)bst <= 20)
                            {
                                label = StringTable.GetString("BasicSearchType_" + bindValue);
                            }
                        }
                        break;
                    case BindType.Field:
                        // Drops the first seven characters and the last one. For instance,
                        // "Field:[Amount]" (14 characters) gives Substring(7, 6), which is
                        // "Amount". Values shorter than 8 characters, or without the prefix, keep
                        // the raw bindValue.
                        if (bindValue.StartsWith("Field:") && bindValue.Length >= 8)
                        {
                            label = bindValue.Substring(7, bindValue.Length - 8);
                        }
                        break;
                    case BindType.ObnevioExpression:
                        label = StringTable.GetString("CUSTOM_INPUT");
                        break;
                    case BindType.QuickSearch:
                        label = StringTable.GetString("QUICK_SEARCH");
                        break;
                }
            }
            return label;
        }

        /// <summary>
        /// The element name picks the constraint type, and an unrecognized name leaves
        /// constraintType unset but still reads condition attributes and children. formElementInput
        /// is always created. For bound constraints it receives only BindValue and the two flags,
        /// not InputType, so the flags GenerateSearchConstraintsXml writes depend on the InputType
        /// the caller sends back. Flags default to false when absent.
        /// </summary>
        internal ConstraintTreeNode ParseConstraint(XmlNode constraintNode)
        {
            ConstraintTreeNode constraint = new ConstraintTreeNode();
            constraint.formElementInput = new FormElement();
            if (constraintNode.Name == "AndConstraint")
            {
                constraint.constraintType = ConstraintType.And.ToString();
            }
            else if (constraintNode.Name == "OrConstraint")
            {
                constraint.constraintType = ConstraintType.Or.ToString();
            }
            else if (constraintNode.Name == "BoundConstraint")
            {
                constraint.constraintType = ConstraintType.Bound.ToString();
                if (constraintNode.Attributes["ConstraintInput"] != null)
                {
                    constraint.formElementInput.BindValue = constraintNode.Attributes["ConstraintInput"].Value;
                }
                if (constraintNode.Attributes["ComparisonType"] != null)
                {
                    constraint.comparisonType = constraintNode.Attributes["ComparisonType"].Value;
                }
                constraint.matchAll = constraintNode.Attributes["MatchAll"] != null && Util.GetBooleanValue(constraintNode.Attributes["MatchAll"].Value, false);
                constraint.matchWholeWord = constraintNode.Attributes["MatchWholeWord"] != null && Util.GetBooleanValue(constraintNode.Attributes["MatchWholeWord"].Value, false);
                constraint.useWildcards = constraintNode.Attributes["UseWildcards"] != null && Util.GetBooleanValue(constraintNode.Attributes["UseWildcards"].Value, false);
                constraint.formElementInput.matchWholeWord = constraint.matchWholeWord;
                constraint.formElementInput.useWildcards = constraint.useWildcards;
            }
            else if (constraintNode.Name == "CustomConstraint")
            {
                constraint.constraintType = ConstraintType.Custom.ToString();
                if (constraintNode.Attributes["ConstraintDefinition"] != null)
                {
                    constraint.constraintDefinition = constraintNode.Attributes["ConstraintDefinition"].Value;
                }
            }
            // Condition type and value are read only when ConditionInput is present, matching how
            // they are written together.
            if (constraintNode.Attributes["ConditionInput"] != null)
            {
                constraint.conditionInput = constraintNode.Attributes["ConditionInput"].Value;
                if (constraintNode.Attributes["ConditionType"] != null)
                {
                    constraint.conditionType = constraintNode.Attributes["ConditionType"].Value;
                }
                if (constraintNode.Attributes["ConditionValue"] != null)
                {
                    constraint.conditionValue = constraintNode.Attributes["ConditionValue"].Value;
                }
            }

            List<ConstraintTreeNode> children = new List<ConstraintTreeNode>();
            // Every child node is parsed recursively and added, so the tree shape is kept one to
            // one.
            foreach (XmlNode childNode in constraintNode.ChildNodes)
            {
                ConstraintTreeNode child = ParseConstraint(childNode);
                children.Add(child);
            }

            constraint.children = children.ToArray();
            return constraint;
        }

        /// <summary>
        /// The inverse of ParseConstraint: builds one element per constraint, named from its type,
        /// and recurses into its children. Enum.Parse throws on an unknown or null constraintType.
        /// SaveSearchForm does not catch that, so the save stops before the file is written.
        /// </summary>
        internal static XmlNode GenerateSearchConstraintsXml(XmlDocument xmldoc, ConstraintTreeNode constraint)
        {
            XmlNode retNode = null;
            String nodeName = "";
            ConstraintType type = (ConstraintType)Enum.Parse(typeof(ConstraintType), constraint.constraintType);
            switch (type)
            {
                case ConstraintType.And:
                    nodeName = "AndConstraint";
                    break;
                case ConstraintType.Or:
                    nodeName = "OrConstraint";
                    break;
                case ConstraintType.Bound:
                    nodeName = "BoundConstraint";
                    break;
                case ConstraintType.Custom:
                    nodeName = "CustomConstraint";
                    break;
            }

            retNode = xmldoc.CreateNode(XmlNodeType.Element, nodeName, "");
            if (type == ConstraintType.Bound)
            {
                XmlConfigHelper.AddAttribute(xmldoc, retNode, "ConstraintInput", constraint.formElementInput.BindValue);
                XmlConfigHelper.AddAttribute(xmldoc, retNode, "ComparisonType", constraint.comparisonType.ToString());
                // Only "True" is ever written, and a missing attribute reads back as false.
                // MatchAll applies only to CheckBoxList inputs. DateRange always gets
                // MatchWholeWord. Textbox writes each flag that is set. Any other input type
                // writes neither flag.
                if (constraint.formElementInput.InputType == InputType.CheckBoxList.ToString() && constraint.matchAll)
                {
                    XmlConfigHelper.AddAttribute(xmldoc, retNode, "MatchAll", "True");
                }
                if (constraint.formElementInput.InputType == InputType.DateRange.ToString())
                {
                    XmlConfigHelper.AddAttribute(xmldoc, retNode, "MatchWholeWord", "True");
                }
                if (constraint.formElementInput.InputType == InputType.Textbox.ToString())
                {
                    if (constraint.formElementInput.matchWholeWord)
                    {
                        XmlConfigHelper.AddAttribute(xmldoc, retNode, "MatchWholeWord", "True");
                    }
                    if (constraint.formElementInput.useWildcards)
                    {
                        XmlConfigHelper.AddAttribute(xmldoc, retNode, "UseWildcards", "True");
                    }
                }
            }
            else if (type == ConstraintType.Custom)
            {
                if (!String.IsNullOrEmpty(constraint.constraintDefinition))
                {
                    XmlConfigHelper.AddAttribute(xmldoc, retNode, "ConstraintDefinition", constraint.constraintDefinition);
                }
            }
            // The three condition attributes are written together whenever conditionInput is
            // non-empty.
            if (!String.IsNullOrEmpty(constraint.conditionInput))
            {
                XmlConfigHelper.AddAttribute(xmldoc, retNode, "ConditionInput", constraint.conditionInput);
                XmlConfigHelper.AddAttribute(xmldoc, retNode, "ConditionType", constraint.conditionType.ToString());
                XmlConfigHelper.AddAttribute(xmldoc, retNode, "ConditionValue", constraint.conditionValue);
            }
            if (constraint.children != null && constraint.children.Length > 0)
            {
                foreach (ConstraintTreeNode childConstraint in constraint.children)
                {
                    XmlNode childNode = SearchFormService.GenerateSearchConstraintsXml(xmldoc, childConstraint);
                    retNode.AppendChild(childNode);
                }
            }

            return retNode;
        }

        /// <summary>
        /// Keeps only the letters and digits of name (Char.IsLetterOrDigit, so non-ASCII letters
        /// count too). If nothing is left, the base is "FORM". Then 1, 2 and so on are appended
        /// until the ID is not in ids. Example: "Q3 Report!" with ids {"Q3Report", "Q3Report1"}
        /// gives "Q3Report2". The loop ends because ids is a finite collection.
        /// </summary>
        internal String GenerateID(ICollection<String> ids, String name)
        {
            StringBuilder builder = new StringBuilder();
            if (!String.IsNullOrEmpty(name))
            {
                foreach (char c in name.ToCharArray())
                {
                    if (Char.IsLetterOrDigit(c))
                    {
                        builder.Append(c);
                    }
                }
            }
            
            String id = builder.ToString();
            if (String.IsNullOrEmpty(id))
            {
                id = "FORM";
            }
            bool found = false;
            String targetId = id;
            int i = 0;
            while (!found)
            {
                if (!ids.Contains(targetId))
                {
                    found = true;
                    break;
                }
                i++;
                targetId = id + i.ToString();
            }

            return targetId;
        }

        /// <summary>
        /// Returns the repository's template names sorted alphabetically without regard to case. On
        /// failure it logs, sets status 500, and puts "BADLOGIN" in the status description when the
        /// message matches either localized bad-login string or contains "9010", otherwise the raw
        /// message. It then returns the names gathered so far.
        /// </summary>
        [WLWebMethod]
        public string[] GetAllTemplates(string vdirName, string repoName)
        {
            List<String> templateNames = new List<String>();
            try
            {
                WLConnection wlSession = this.GetConnection(vdirName, repoName, -1);
                Obnevio.RepositoryAccess.Session session = wlSession.Session;

                foreach (WLTemplateInfo template in new FieldCache().GetAllTemplates(session))
                {
                    templateNames.Add(template.name);
                }

                templateNames.Sort(delegate(String strA, String strB)
                {
                    return string.Compare(strA, strB, true);
                });

            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                Internationalizer i = new Internationalizer();
                i.LoadStrings();

                System.Web.HttpContext.Current.Response.StatusCode = 500;


                if (!String.IsNullOrEmpty(e.Message) && (e.Message.Equals(i.GetString("STR_BAD_LOGIN")) || e.Message.Equals(i.GetString("STR_BAD_LOGIN_DOMAIN")) || e.Message.IndexOf("9010") > -1))
                {
                    System.Web.HttpContext.Current.Response.StatusDescription = "BADLOGIN";
                }
                else
                {
                    System.Web.HttpContext.Current.Response.StatusDescription = e.Message;
                }
            }

            return templateNames.ToArray();
        }

        /// <summary>
        /// Returns the item list of the named field. On failure it uses the same 500/BADLOGIN
        /// reporting as GetAllTemplates and returns null rather than an empty array.
        /// </summary>
        [WLWebMethod]
        public string[] GetDefaultList(string fieldName, string vdirName, string repoName)
        {
            try
            {
                WLConnection wlSession = this.GetConnection(vdirName, repoName, -1);
                Obnevio.RepositoryAccess.Session session = wlSession.Session;

                Obnevio.RepositoryAccess.Field field = Obnevio.RepositoryAccess.Field.GetInfo(fieldName, session);

                Obnevio.RepositoryAccess.FieldItemList itemList = field.GetItemList();
                List<String> defaultListVals = new List<string>();
                foreach (String listVal in (List<String>)itemList)
                {
                    defaultListVals.Add(listVal);
                }
                return defaultListVals.ToArray();
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                Internationalizer i = new Internationalizer();
                i.LoadStrings();

                System.Web.HttpContext.Current.Response.StatusCode = 500;


                if (!String.IsNullOrEmpty(e.Message) && (e.Message.Equals(i.GetString("STR_BAD_LOGIN")) || e.Message.Equals(i.GetString("STR_BAD_LOGIN_DOMAIN")) || e.Message.IndexOf("9010") > -1))
                {
                    System.Web.HttpContext.Current.Response.StatusDescription = "BADLOGIN";
                }
                else
                {
                    System.Web.HttpContext.Current.Response.StatusDescription = e.Message;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns three parallel collections indexed alike: field names, field types and list
        /// values. The list-values entry stays empty except for list fields that have values.
        /// Fields come from the cache's sorted definitions. On failure, the shared 500/BADLOGIN
        /// reporting runs and the partial collections are returned.
        /// </summary>
        [WLWebMethod]
        public FieldData GetAllTemplateFields(string vdirName, string repoName)
        {
            List<List<String>> listFieldArray = new List<List<String>>();
            List<String> dataFields = new List<String>();
            List<Obnevio.RepositoryAccess.FieldType> fTypes = new List<Obnevio.RepositoryAccess.FieldType>();
            FieldData fieldData = new FieldData();

            try
            {
                bool backgroundThreadsFinished = false;

                WLConnection wlSession = this.GetConnection(vdirName, repoName, -1);

                FieldCache fieldCache = new FieldCache();
                fieldCache.CacheAllFields(wlSession, ref backgroundThreadsFinished);
                int index = 0;
                foreach (FieldDefinition field in fieldCache.m_fieldDefinitionCacheSorted)
                {
                    dataFields.Add(field.name);
                    String typeString = field.type.ToString();
                    // field.type is an integer, and its decimal text is parsed back into the
                    // FieldType with that numeric value, which Enum.Parse accepts.
                    Obnevio.RepositoryAccess.FieldType fieldType = (Obnevio.RepositoryAccess.FieldType)Enum.Parse(typeof(Obnevio.RepositoryAccess.FieldType), typeString);
                    fTypes.Add(fieldType);
                    listFieldArray.Add(new List<String>());
                    if (field.type == (int)SearchFormField.LIST && field.listValues != null)
                    {
                        foreach (String t in field.listValues)
                        {
                            listFieldArray[index].Add(t);
                        }
                    }
                    index++;
                }

            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                Internationalizer i = new Internationalizer();
                i.LoadStrings();

                System.Web.HttpContext.Current.Response.StatusCode = 500;


                if (!String.IsNullOrEmpty(e.Message) && (e.Message.Equals(i.GetString("STR_BAD_LOGIN")) || e.Message.Equals(i.GetString("STR_BAD_LOGIN_DOMAIN")) || e.Message.IndexOf("9010") > -1))
                {
                    System.Web.HttpContext.Current.Response.StatusDescription = "BADLOGIN";
                }
                else
                {
                    System.Web.HttpContext.Current.Response.StatusDescription = e.Message;
                }
            }

            fieldData.fieldData = dataFields.ToArray();
            fieldData.fTypes = fTypes.ToArray();
            fieldData.listFieldArray = listFieldArray;
            return fieldData;
        }

        /// <summary>
        /// Returns the sortable columns as jagged arrays. Index 0 holds the basic system columns
        /// and index 1 the record-management columns, each with its column number. Each requested
        /// template then adds a Field option per field name. These column numbers are the values
        /// saveSortOptions stores and LoadSearchForm parses back.
        /// </summary>
        [WLWebMethod]
        public SortOption[][] GetSortOptions(string vdirName, string repoName, string[] templateNames)
        {
            SystemColumn[] systemCols = new SystemColumn[]{SystemColumn.Name, 
                        SystemColumn.CreationTime, 
                        SystemColumn.Creator, 
                        SystemColumn.Size, 
                        SystemColumn.PageCount,
                        SystemColumn.ModificationTime,
                        SystemColumn.Type,
                        SystemColumn.VolumeName,
                        SystemColumn.TemplateName,
                        SystemColumn.Path,
                        SystemColumn.Locked,
                        SystemColumn.ID,
                        SystemColumn.SignatureStatus
            };

            Internationalizer i = new Internationalizer();
            i.LoadStrings();

            SortOption[] basicSortOptions = new SortOption[systemCols.Length];
            int index = 0;
            foreach (SystemColumn systemCol in systemCols)
            {
                SortOption option = new SortOption();
                option.type = SortOptionType.Basic;
                try
                {
                    // A column whose key lookup throws ArgumentException is left out, and index
                    // counts only the columns kept. Array.Resize then trims the unused tail.
                    option.displayName = i.GetString(ColumnDefs.getKey(systemCol));
                }
                catch (ArgumentException)
                {
                    // getKey names no such column: it is not offered.
                    continue;
                }
                option.columnNumber = (int)systemCol;
                basicSortOptions[index] = option;
                index++;
            }
            Array.Resize(ref basicSortOptions, index);

            SystemColumn[] recordManagementCols = new SystemColumn[]{
                        SystemColumn.FolderLinkCount, 
                        SystemColumn.HoldCount, 
                        SystemColumn.IsDeclaredRecord, 
                        SystemColumn.RetentionStatus,
                        SystemColumn.TimeToExpire,
                        SystemColumn.TimeToReview,
                        SystemColumn.TimeToTransfer,
                        SystemColumn.ScheduleName,
                        SystemColumn.StartDate,
                        SystemColumn.DestroyDate,
                        SystemColumn.Stage,
                        SystemColumn.TransferStatus
            };

            SortOption[] rmSortOptions = new SortOption[recordManagementCols.Length];
            index = 0;
            foreach (SystemColumn systemCol in recordManagementCols)
            {
                SortOption option = new SortOption();
                option.type = SortOptionType.RecordManagement;
                try
                {
                    option.displayName = i.GetString(ColumnDefs.getKey(systemCol));
                }
                catch (ArgumentException)
                {
                    // getKey names no such column: it is not offered.
                    continue;
                }
                option.columnNumber = (int)systemCol;
                rmSortOptions[index] = option;
                index++;
            }
            Array.Resize(ref rmSortOptions, index);
            if (templateNames.Length > 0)
            {
                // Sized for the two system arrays plus one array per template. retIndex advances
                // only after a template succeeds, so after a failed template the later arrays move
                // up one slot and the last slot stays null.
                SortOption[][] retArray = new SortOption[templateNames.Length + 2][];
                retArray[0] = basicSortOptions;
                retArray[1] = rmSortOptions;
                int retIndex = 2;
                foreach (String name in templateNames)
                {
                    try
                    {
                        index = 0;
                        // GetTemplateFields catches its own errors and returns empty arrays, so a
                        // failing template usually adds an empty option array here rather than
                        // reaching the catch below.
                        FieldData templateFields = this.GetTemplateFields(vdirName, repoName, name);
                        SortOption[] sortOptions = new SortOption[templateFields.fieldData.Length];
                        foreach (String field in templateFields.fieldData)
                        {
                            SortOption option = new SortOption();
                            option.type = SortOptionType.Field;
                            option.displayName = field;
                            sortOptions[index] = option;
                            index++;
                        }
                        retArray[retIndex] = sortOptions;
                        retIndex++;
                    }
                    catch (Exception e)
                    {
                        Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                    }
                }
                return retArray;
            }
            return new SortOption[][] { basicSortOptions, rmSortOptions };
        }

        /// <summary>
        /// Returns names, types and list values for the fields of one template, in the same
        /// parallel layout as GetAllTemplateFields. Index i of each collection describes the same
        /// field. On failure it uses the shared 500/BADLOGIN reporting and returns what was
        /// collected.
        /// </summary>
        [WLWebMethod]
        public FieldData GetTemplateFields(string vdirName, string repoName, string templateName)
        {
            List<List<String>> listFieldArray = new List<List<String>>();
            List<String> dataFields = new List<String>();
            List<Obnevio.RepositoryAccess.FieldType> fTypes = new List<Obnevio.RepositoryAccess.FieldType>();
            FieldData fieldData = new FieldData();


            try
            {
                WLConnection wlSession = this.GetConnection(vdirName, repoName, -1);
                Obnevio.RepositoryAccess.Session session = wlSession.Session;
                Obnevio.RepositoryAccess.FieldInfo[] fieldInfoArray = (new FieldCache().RetrieveTemplate(session, templateName)).Fields;

                int index = 0;
                foreach (Obnevio.RepositoryAccess.FieldInfo fieldInfo in fieldInfoArray)
                {
                    dataFields.Add(fieldInfo.Name);
                    fTypes.Add(fieldInfo.FieldType);
                    listFieldArray.Add(new List<String>());
                    // Only List-typed fields fill their entry with item values. All other fields
                    // keep an empty list so the indexes stay aligned.
                    if (fieldInfo.FieldType == Obnevio.RepositoryAccess.FieldType.List)
                    {
                        foreach (String t in ((List<String>)fieldInfo.GetItemList()))
                        {
                            listFieldArray[index].Add(t);
                        }
                    }
                    index++;
                }
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                Internationalizer i = new Internationalizer();
                i.LoadStrings();

                System.Web.HttpContext.Current.Response.StatusCode = 500;


                if (!String.IsNullOrEmpty(e.Message) && (e.Message.Equals(i.GetString("STR_BAD_LOGIN")) || e.Message.Equals(i.GetString("STR_BAD_LOGIN_DOMAIN")) || e.Message.IndexOf("9010") > -1))
                {
                    System.Web.HttpContext.Current.Response.StatusDescription = "BADLOGIN";
                }
                else
                {
                    System.Web.HttpContext.Current.Response.StatusDescription = e.Message;
                }
            }

            fieldData.fieldData = dataFields.ToArray();
            fieldData.fTypes = fTypes.ToArray();
            fieldData.listFieldArray = listFieldArray;
            return fieldData;
        }
    }
}
