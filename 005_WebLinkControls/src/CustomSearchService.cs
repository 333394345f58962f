/*
 * Builds a search form description for a client to render, and turns the values a user submits
 * into a search query string. GetSearchFormInfo loads the form's compiled XML file, reads its
 * header, then walks the children of the UI element. It does this through getSearchFormUI,
 * MakeElements, GetElement and GetUIChildren, which recurse on one shared XPathNavigator. Each
 * loop that moves into children moves back to the parent in a finally block, so every caller finds
 * the navigator where it left it. GetSearchFormInfo stores the form id, repository name and a
 * fresh required-control list in instance fields before the walk, because BuildSortSelectorUI and
 * the RequiredFieldValidator case read them mid-walk. GetSearchQuery parses the form's Query
 * element with the submitted values and a token map into a query string.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Text.RegularExpressions;
using System.Xml.XPath;
using System.Web;
using System.Web.UI;
using WebLinkControls;
using WLConfigUtility;
using WLConfigUtility.SearchFormUtil;
using System.IO;
using WebLinkControls.HttpHandlers;
using System.IdentityModel;

namespace WebLinkControls
{

    class CustomSearchService : BaseIHttpHandlerClass
    {
        /// <summary>
        /// Loaded once per instance in the constructor; BuildSortSelectorUI uses it for the
        /// localized sort label and for the names of system sort columns.
        /// </summary>
        Internationalizer strings = new Internationalizer();
        public CustomSearchService()
        {
            strings.LoadStrings();
        }
        [WLWebMethod]
        public SearchFormInfo GetSearchFormInfo(string searchFormID, string repoName)
        {
            SearchFormInfo info = new SearchFormInfo();
            // These three fields are set before the UI walk because the walk reads them rather
            // than taking them as arguments. Resetting the list here keeps one call's required
            // controls from mixing into the next.
            requiredControls = new List<string>();
            m_searchFormId = searchFormID;
            m_repoName = repoName;

            CustomizationHelper helper = new CustomizationHelper(WLConnectionManager.GetAccountId(repoName), WLConfigHelper.UseWebStorage, "");
            // The same compiled file is loaded twice: here as an XmlDocument for the header
            // values, and again in GetSearchRootNode as an XPathDocument for the UI walk.
            string searchFormFile = helper.GetSearchFormsCompiledFile(repoName, searchFormID);
            XmlDocument searchFormDoc = new XmlDocument();
            searchFormDoc.Load(searchFormFile);

            // If SearchForm is missing, name and description stay null here, but GetSearchRootNode
            // later throws because it cannot find the same element.
            XmlNode searchForm = searchFormDoc.SelectSingleNode("/Weblink.SearchForm/SearchForm");
            if (searchForm != null)
            {
                info.name = XmlConfigHelper.GetAttributeValue(searchForm, "Name");
                info.description = XmlConfigHelper.GetAttributeValue(searchForm, "Description");
            }
            var summary = searchFormDoc.SelectSingleNode("/Weblink.SearchForm/SearchForm/Summary");
            if (summary != null)
            {
                info.summary = summary.InnerText;
            }
            XPathNavigator nav = GetSearchRootNode(repoName, searchFormID);
            info.elements = getSearchFormUI(repoName, nav);
            // Must follow getSearchFormUI, since RequiredFieldValidator elements add to
            // requiredControls only while the UI is walked.
            info.requiredControls = requiredControls.ToArray();

            WLVirtualDirectory vDir;
            // If no virtual directory is found, vDir stays at its default and the grid is not
            // shown.
            var hasGetDirectory = WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(repoName)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vDir);
            // The && short-circuits, so vDir is never read when the lookup failed.
            info.displaySearchResultsGrid = hasGetDirectory && vDir.EnableCustomSearchGridView;
            return info;
        }
        /// <summary>
        /// Rereads the compiled file on every call and returns a navigator positioned on the
        /// SearchForm element. The navigator stays usable after the reader is disposed because
        /// XPathDocument keeps the loaded tree in memory. It throws if the document has no
        /// SearchForm root.
        /// </summary>
        private XPathNavigator GetSearchRootNode(string repoName, string searchFormID) {
            WLConnection conn = GetConnection(repoName);
            CustomizationHelper helper = new CustomizationHelper(WLConnectionManager.GetAccountId(repoName), WLConfigHelper.UseWebStorage, conn != null ? conn.VdirName : "");
            string file = helper.GetSearchFormsCompiledFile(repoName, searchFormID);
            using (XmlReader reader = XmlReader.Create(file))
            {
                XPathDocument doc = new XPathDocument(reader, XmlSpace.Preserve);
                XPathNavigator nav = doc.CreateNavigator();
                XPathNodeIterator it = nav.Select("/Weblink.SearchForm/SearchForm");
                if (it.MoveNext())
                {
                    return it.Current;
                }
            }
            throw new Exception("Can't find configuration for search type " + searchFormID);
        }
        /// <summary>
        /// Moves to the UI child, turns each child node into zero or one elements, and then
        /// restores the navigator through the two finally blocks. It returns an empty array when
        /// there is no UI child. The empty namespace argument means only a UI element with no
        /// namespace matches.
        /// </summary>
        private SearchFormUIElement[] getSearchFormUI(string repoName, XPathNavigator node)
        {

            var results = new List<SearchFormUIElement>();
            if (node.MoveToChild("UI", ""))
            {
                try
                {
                    if (node.MoveToFirstChild())
                    {
                        try
                        {
                            do
                            {
                                foreach (var el in MakeElements(repoName, node))
                                {
                                    results.Add(el);
                                }
                            }
                            while (node.MoveToNext());
                        }
                        finally
                        {
                            // Undoes MoveToFirstChild, even if MakeElements throws partway through
                            // the children.
                            node.MoveToParent();
                        }
                    }
                }
                finally
                {
                    node.MoveToParent();
                }
            }
            return results.ToArray();
        }

        /// <summary>
        /// Splits an element's OuterXml into its opening tag and its last closing tag. The lazy
        /// group stops at the first '&gt;', and the greedy .* pushes the second group to the final
        /// closing tag. For example, &lt;td colspan="2"&gt;&lt;span&gt;x&lt;/span&gt;&lt;/td&gt;
        /// gives &lt;td colspan="2"&gt; and &lt;/td&gt;. A self-closing element such as &lt;br/&gt;
        /// has no closing tag, so the match fails and both strings are empty.
        /// </summary>
        private static string[] PullTags(XPathNavigator node)
        {
            Regex regex = new Regex(@"(<[^>]+?>).*(</[^>]+>)", RegexOptions.Singleline);
            var match = regex.Match(node.OuterXml);
            return new string[] { match.Groups[1].Value, match.Groups[2].Value };
        }

        /// <summary>
        /// Maps one element, by local name, to a UI element. Container tags recurse through
        /// GetUIChildren. Any name not listed returns the blank item, with its default type and
        /// isUserInputField false.
        /// </summary>
        private SearchFormUIElement GetElement(string repoName, string tag, XPathNavigator node)
        {
            var item = new SearchFormUIElement();
            item.isUserInputField = false;
            switch (node.LocalName)
            {
                case "table":
                    item.type = SearchFormElementType.TABLE;
                    item.children = GetUIChildren(repoName, node);
                    GetCommonAttributes(node, ref item);
                    break;
                case "tr":
                    item.type = SearchFormElementType.TR;
                    item.children = GetUIChildren(repoName, node);
                    GetCommonAttributes(node, ref item);
                    break;
                case "td":
                    // A td is returned as its own TDElement: colspan, style and class are read
                    // directly onto it instead of onto item.
                    var td = new TDElement();
                    td.type = SearchFormElementType.TD;
                    td.colspan = XmlHelper.ReadAttribute(node, "colspan");
                    td.children = GetUIChildren(repoName, node);
                    td.cssStyle = XmlHelper.ReadAttribute(node, "style");
                    td.cssClass = XmlHelper.ReadAttribute(node, "class");
                    GetCommonAttributes(node, ref item);
                    return td;
                case "span":
                    item.type = SearchFormElementType.SPAN;
                    item.children = GetUIChildren(repoName, node);
                    GetCommonAttributes(node, ref item);
                    break;

                case "label":
                    item.type = SearchFormElementType.LABEL;
                    item.forAtt = XmlHelper.ReadAttribute(node, "for");
                    GetCommonAttributes(node, ref item);
                    var labelText = node.InnerXml;
                    if (!String.IsNullOrEmpty(labelText))
                    {
                        item.innerText = labelText;
                    }
                    break;

                case "input":
                    var input = new InputElement();
                    input.isUserInputField = true;
                    input.inputType = XmlHelper.ReadAttribute(node, "type");
                    // Only a missing or empty type attribute gives a text field. Any given type,
                    // even "text" or "radio", is classed as INPUTLIST.
                    if(string.IsNullOrEmpty(input.inputType))
                    {
                        input.inputType = "text";
                        input.type = SearchFormElementType.INPUTTEXT;
                    }
                    else
                    {
                        input.type = SearchFormElementType.INPUTLIST;
                    }
                    input.name = XmlHelper.ReadAttribute(node, "name");
                    input.id = XmlHelper.ReadAttribute(node, "id");
                    input.value = XmlHelper.ReadAttribute(node, "value");
                    input.cssStyle = XmlHelper.ReadAttribute(node, "style");
                    input.cssClass = XmlHelper.ReadAttribute(node, "class");
                    input.checkedAtt = XmlHelper.ReadAttribute(node, "checked");
                    input.maxlength = XmlHelper.ReadAttribute(node, "maxlength");
                    input.pattern = XmlHelper.ReadAttribute(node, "pattern");
                    return input;

                // GetCommonAttributes runs first, so its class is then replaced. For example,
                // CssClass="wide" with style="color:red" gives the class "btn btn-primary wide btn
                // CustomSearchSubmitButton" and the style "color:red;border-radius:
                // 2px!important".
                case "Submit":
                    item.type = SearchFormElementType.SUBMIT;
                    GetCommonAttributes(node, ref item);
                    item.innerText = XmlHelper.ReadAttribute(node, "Text");
                    var submitClass = XmlHelper.ReadAttribute(node, "CssClass");
                    item.cssClass = "btn btn-primary";
                    if (!string.IsNullOrEmpty(submitClass))
                    {
                        item.cssClass += " " + submitClass;
                    }
                    if(string.IsNullOrEmpty(item.cssStyle))
                    {
                        item.cssStyle = "border-radius: 2px!important";
                    } else {
                        item.cssStyle += ";border-radius: 2px!important";
                    }
                    if (string.IsNullOrEmpty(item.cssClass))
                    {
                        item.cssClass = "btn CustomSearchSubmitButton";
                    }
                    else
                    {
                        item.cssClass += " btn CustomSearchSubmitButton";
                    }
                    break;

                case "DateInput":
                    item.type = SearchFormElementType.DATE;
                    item.isUserInputField = true;
                    GetCommonAttributes(node, ref item);
                    // A CssClass attribute replaces any class that GetCommonAttributes set. Either
                    // way simple_date is appended; for example, class="a" gives "a simple_date".
                    var dateClass = XmlHelper.ReadAttribute(node, "CssClass");
                    if (!string.IsNullOrEmpty(dateClass))
                    {
                        item.cssClass = dateClass;
                    }
                    if (string.IsNullOrEmpty(item.cssClass))
                    {
                        item.cssClass = "simple_date";
                    }
                    else
                    {
                        item.cssClass += " simple_date";
                    }
                    // The capitalized Value attribute overrides any lowercase value that
                    // GetCommonAttributes copied.
                    var value = XmlHelper.ReadAttribute(node, "Value");
                    if (!String.IsNullOrEmpty(value))
                    {
                        item.value = value;
                    }
                    break;

                case "select":
                    item.type = SearchFormElementType.SELECT;
                    item.children = GetUIChildren(repoName, node);
                    // GetCommonAttributes runs after this line, so a non-empty value attribute on
                    // the select itself replaces the default taken from its options.
                    item.value = GetDefaultListValue(node);
                    item.multiple = XmlHelper.ReadAttribute(node, "multiple");
                    item.isUserInputField = true;
                    item.selected = "selected";
                    GetCommonAttributes(node, ref item);
                    break;
                case "option":
                    item.type = SearchFormElementType.OPTION;
                    item.selected = XmlHelper.ReadAttribute(node, "selected");
                    if (!String.IsNullOrEmpty(node.InnerXml))
                    {
                        // InnerXml keeps any markup inside the option, not only its text.
                        item.innerText = node.InnerXml;
                    }
                    GetCommonAttributes(node, ref item);
                    break;

                case "Reset":
                    item.type = SearchFormElementType.RESET;
                    GetCommonAttributes(node, ref item);
                    // The button text comes from the Value attribute, and a CssClass attribute
                    // replaces class. With neither set, the class ends up as "btn btn-neutral
                    // SearchResetButton".
                    item.innerText = XmlHelper.ReadAttribute(node, "Value");
                    var resetClass = XmlHelper.ReadAttribute(node, "CssClass");
                    if (!string.IsNullOrEmpty(resetClass))
                    {
                        item.cssClass = resetClass;
                    }

                    if (string.IsNullOrEmpty(item.cssStyle))
                    {
                        item.cssStyle = "border-radius: 2px!important";
                    }
                    else
                    {
                        item.cssStyle += ";border-radius: 2px!important";
                    }
                    if (string.IsNullOrEmpty(item.cssClass))
                    {
                        item.cssClass = "btn btn-neutral SearchResetButton";
                    }
                    else
                    {
                        item.cssClass += " btn btn-neutral SearchResetButton";
                    }
                    break;

                case "DynamicListInput":
                    // Replaces the blank item entirely. BuildDynamicListUI returns null on any
                    // error, in which case the blank item is kept.
                    var dynamicItem = BuildDynamicListUI(repoName, node);
                    if (dynamicItem != null)
                    {
                        item = dynamicItem;
                        item.isUserInputField = true;
                    }
                    break;

                case "br":
                    item.type = SearchFormElementType.BR;
                    break;

                case "SortSelector":
                    // Replaces the item completely; the selector reads the form id and repository
                    // from the instance fields set in GetSearchFormInfo.
                    item = BuildSortSelectorUI(node);
                    break;

                case "RequiredFieldValidator":
                    SearchFormUIElement labelElement = new SearchFormUIElement();
                    // The validator's content is shown as an inline label in place of the
                    // validator itself.
                    labelElement.innerText = node.InnerXml;
                    labelElement.type = SearchFormElementType.LABEL;
                    labelElement.cssStyle = "display:inline";
                    item = labelElement;
                    // Store required controls for client side validation
                    requiredControls.Add(XmlHelper.ReadAttribute(node, "ControlToValidate"));
                    break;

            }
            return item;
        }

        /// <summary>
        /// Chooses a list's default. A child with a non-empty selected attribute sets the default
        /// to its InnerXml, and the last such child wins. Otherwise the result is the first element
        /// child's value attribute, or its InnerXml when ReadAttribute gives null. For example,
        /// &lt;option value="1"&gt;One&lt;/option&gt;&lt;option value="2"
        /// selected="selected"&gt;Two&lt;/option&gt; gives "Two"; without the selected attribute it
        /// gives "1". With no children it returns "".
        /// </summary>
        public string GetDefaultListValue(XPathNavigator node)
        {
            string defaultValue = "";
            var list = new List<SearchFormUIElement>();
            var listValues = new List<string>();
            if (node.HasChildren && node.MoveToFirstChild())
            {
                try
                {
                    do
                    {
                        if (node.NodeType == XPathNodeType.Element)
                        {
                            // Only element children are collected here, but the selected check
                            // below runs for every child node.
                            listValues.Add(XmlHelper.ReadAttribute(node, "value") ?? node.InnerXml);
                        }
                        if (!String.IsNullOrEmpty(XmlHelper.ReadAttribute(node, "selected")))
                        {
                            defaultValue = node.InnerXml;
                        }
                    }
                    while (node.MoveToNext());
                }
                finally
                {
                    node.MoveToParent();
                }
            }
            if (string.IsNullOrEmpty(defaultValue) && listValues.Count > 0)
            {
                defaultValue = listValues[0];
            }
            return defaultValue;
        }

        /// <summary>
        /// Builds either a dropdown or a group of radio buttons or checkboxes whose items come from
        /// the repository session. Any exception returns null, and GetElement then keeps its blank
        /// item. Items are fetched only when both BindType and BindValue are present and the
        /// connection has a session; otherwise the list is built empty.
        /// </summary>
        public SearchFormUIElement BuildDynamicListUI(string repoName, XPathNavigator node)
        {
            try
            {
                var item = new SearchFormUIElement();
                var bindTypeAtt = XmlHelper.ReadAttribute(node, "BindType");
                BindType bindType = BindType.BasicSearchType;

                switch (bindTypeAtt)
                {
                    case "Basic":
                        bindType = BindType.BasicSearchType;
                        break;
                    case "Common":
                        bindType = BindType.CommonField;
                        break;
                    case "Field":
                        bindType = BindType.Field;
                        break;
                }

                var bindValueAtt = XmlHelper.ReadAttribute(node, "BindValue");
                var itemList = new List<KeyValuePair<string, string>>();
                var defaultListValueName = "";
                
                if (!string.IsNullOrEmpty(bindTypeAtt) && !string.IsNullOrEmpty(bindValueAtt))
                {
                    // If GetConnection returns null, reading Session throws and the catch returns
                    // null.
                    var conn = GetConnection(repoName);

                    if (conn.Session != null)
                    {
                        if (bindType == BindType.BasicSearchType || bindType == BindType.BasicSearchType)
                        {
                            // Enum.Parse throws on a BindValue that is not a BasicSearchType name,
                            // which leads to the null return.
                            BasicSearchType bSType = (BasicSearchType)Enum.Parse(typeof(BasicSearchType), bindValueAtt);
                            var listItems = InputListBuilder.GetDefaultList(bSType, conn.Session);
                            itemList.AddRange(listItems);
                        }
                        else if (bindType == BindType.Field)
                        {
                            // Fills defaultListValueName, which serves as the default below when
                            // no Default attribute is configured.
                            var listItems = InputListBuilder.GetDefaultList(bindValueAtt, conn.Session, out defaultListValueName);
                            itemList.AddRange(listItems);
                        }
                    }
                }

                var appearance = XmlHelper.ReadAttribute(node, "ListAppearanceType");
                // An absent or unrecognized ListAppearanceType falls back to a dropdown.
                ListAppearanceType listAppearanceType = ListAppearanceType.DropdownList;
                switch (appearance)
                {
                    case "List":
                        listAppearanceType = ListAppearanceType.DropdownList;
                        break;
                    case "Buttons":
                        listAppearanceType = ListAppearanceType.Buttons;
                        break;
                }
                string id = XmlHelper.ReadAttribute(node, "id");
                if (!string.IsNullOrEmpty(id)) // must strip the suffix off and below reconstruct to ensure label for points to correct id
                {
                    // An id shorter than eight characters makes Substring throw, which leads to
                    // the null return.
                    id = id.Substring(0, id.Length - 8);
                }

                var configured_Default = XmlHelper.ReadAttribute(node, "Default");
                var defaultValue = !string.IsNullOrEmpty(configured_Default) ? configured_Default : defaultListValueName;

                // Convert.ToBoolean treats a missing attribute as false and accepts "true" in any
                // case. Any other text throws FormatException, which leads to the null return.
                string multiSelect = XmlHelper.ReadAttribute(node, "Multiselect");
                

                if (listAppearanceType == ListAppearanceType.Buttons)
                {
                    item.type = SearchFormElementType.SPAN;
                    item.cssStyle = XmlHelper.ReadAttribute(node, "style");
                    item.cssClass = XmlHelper.ReadAttribute(node, "class");

                    string inputType = Convert.ToBoolean(multiSelect) ? "checkbox" : "radio";
                    var children = new List<SearchFormUIElement>();

                    int index = 0;
                    foreach (var itemItem in itemList)
                    {
                        // An item is checked when its value equals the default, or when it is the
                        // first item and there is no default. For example, with items (Open, O)
                        // and (Closed, C), a default of "" checks Open and a default of "C" checks
                        // Closed.
                        var checkedAtt = itemItem.Value == defaultValue || (index == 0 && String.IsNullOrEmpty(defaultValue));

                        InputElement inputEl = new InputElement(); 
                        inputEl.type = SearchFormElementType.INPUTLIST;
                        inputEl.inputType = inputType;
                        inputEl.name = id;
                        // Inputs get ids such as name_0 and name_1, and each label's for attribute
                        // points at its input's id. All inputs share the stripped id as name, so
                        // radio buttons form one group.
                        inputEl.id = inputEl.name + "_" + index.ToString();
                        inputEl.value = itemItem.Value;
                        inputEl.checkedAtt = checkedAtt ? "checked" : "";

                        children.Add(inputEl);

                        SearchFormUIElement labelEl = new SearchFormUIElement();
                        labelEl.type = SearchFormElementType.LABEL;
                        labelEl.forAtt = inputEl.id;
                        labelEl.innerText = itemItem.Key;
                        children.Add(labelEl);

                        index++;
                    }
                    item.children = children.ToArray();
                }
                else
                {
                    item.type = SearchFormElementType.SELECT;
                    item.id = id;
                    if (Convert.ToBoolean(multiSelect))
                    {
                        item.multiple = "multiple";
                    }
                    item.cssStyle = XmlHelper.ReadAttribute(node, "style");
                    item.cssClass = XmlHelper.ReadAttribute(node, "class");
                    if (!String.IsNullOrEmpty(defaultValue))
                    {
                        item.value = defaultValue;
                    }
                    var children = new List<SearchFormUIElement>();
                    foreach (var itemItem in itemList)
                    {
                        var option = new SearchFormUIElement();
                        option.type = SearchFormElementType.OPTION;
                        option.innerText = itemItem.Key;
                        option.value = itemItem.Value;
                        // Only the option whose value equals the default is marked "true"; the
                        // others get null.
                        option.selected = string.Equals(defaultValue, option.value) ? "true" : null;
                        children.Add(option);
                    }
                    item.children = children.ToArray();
                }
                return item;


            }
            catch (Exception ex)
            {
                return null;
            }
        }

        /// <summary>
        /// Builds a span that holds a label and a select of sort options, taken from the
        /// SortOptions element under the form root. The root is reloaded from the file using
        /// m_repoName and m_searchFormId, so it depends on GetSearchFormInfo having set them.
        /// </summary>
        private SearchFormUIElement BuildSortSelectorUI(XPathNavigator currNode)
        {
            SearchFormUIElement span = new SearchFormUIElement();
            span.type = SearchFormElementType.SPAN;
            span.id = XmlHelper.ReadAttribute(currNode, "id");

            SearchFormUIElement label = new SearchFormUIElement();
            label.type = SearchFormElementType.LABEL;
            label.forAtt = "OptionsList";
            var tempLabel = XmlHelper.ReadAttribute(currNode, "Label");
            // Only these two label values are replaced with the localized SORT_BY string; any
            // other label is shown as configured.
            if(tempLabel == "Sort by:" || tempLabel == "SORT_BY")
            {
                tempLabel = strings.GetString("SORT_BY");
            }
            label.innerText = tempLabel;

            SearchFormUIElement select = new SearchFormUIElement();
            select.type = SearchFormElementType.SELECT;
            select.id = "OptionList";
            select.name = "OptionList";
            select.isUserInputField = true;

            var options = new List<SearchFormUIElement>();
            string selectedValue = "";
            var nav = GetSearchRootNode(m_repoName, m_searchFormId);
            if (nav.MoveToChild("SortOptions", ""))
            {
                try {

                    var defaultItem = XmlHelper.ReadAttribute(nav, "Default");
                    if (nav.MoveToFirstChild())
                    {
                        try {
                            do
                            {
                                if (nav.NodeType == XPathNodeType.Element)
                                {
                                    SearchFormUIElement option = new SearchFormUIElement();
                                    option.type = SearchFormElementType.OPTION;
                                    string text = nav.InnerXml;
                                    // An entry starting with "f" is a field name: the rest is used
                                    // as both text and value. Anything else is parsed as a number
                                    // for a system column, whose enum name becomes the value. If
                                    // int.Parse fails, the catch logs the error and stops the
                                    // loop, and the options added so far are kept.
                                    if (text.StartsWith("f"))
                                    {
                                        option.innerText = text.Substring(1);
                                        option.value = option.innerText;
                                    }
                                    else
                                    {
                                        Obnevio.RepositoryAccess.SystemColumn systemCol = (Obnevio.RepositoryAccess.SystemColumn)int.Parse(text);
                                        option.innerText = EntrySorter.GetColumnName(systemCol, strings);
                                        option.value = systemCol.ToString();
                                    }
                                    // The Default is compared with the raw entry text. For
                                    // example, Default="fName" selects the entry fName, whose
                                    // value is "Name".
                                    if (!string.IsNullOrEmpty(defaultItem) && nav.InnerXml == defaultItem)
                                    {
                                        selectedValue = option.value;
                                        option.selected = "selected";
                                    }
                                    options.Add(option);
                                }
                            } while (nav.MoveToNext());
                        } catch  (Exception ex) {
                            Logger.WriteLogEntry("problem setting sort column", WLLogLevel.ERROR);
                        } finally {
                            nav.MoveToParent();
                        }
                    }
                }
                finally {
                    nav.MoveToParent();
                }
            }
            select.children = options.ToArray();

            // With no matching Default, the first option's value becomes the select's value.
            if (string.IsNullOrEmpty(selectedValue) && options.Count > 0)
            {
                selectedValue = options[0].value;
            }
            select.value = selectedValue;

            span.children = new SearchFormUIElement[2];
            span.children[0] = label;
            span.children[1] = select;

            return span;
        }

        /// <summary>
        /// Copies id, class, value and style onto the element only when they are non-empty, so
        /// values a caller set earlier survive when the attribute is absent. The element is changed
        /// through ref and is also returned.
        /// </summary>
        public SearchFormUIElement GetCommonAttributes(XPathNavigator node, ref SearchFormUIElement el)
        {
            string id = XmlHelper.ReadAttribute(node, "id");
            if (!String.IsNullOrEmpty(id))
            {
                el.id = id;
            }
            string classAtt = XmlHelper.ReadAttribute(node, "class");
            if (!String.IsNullOrEmpty(classAtt))
            {
                el.cssClass = classAtt;
            }
            string value = XmlHelper.ReadAttribute(node, "value");
            if (!String.IsNullOrEmpty(value))
            {
                el.value = value;
            }
            string cssStyle = XmlHelper.ReadAttribute(node, "style");
            if (!String.IsNullOrEmpty(cssStyle))
            {
                el.cssStyle = cssStyle;
            }
            return el;
        }
        /// <summary>
        /// Collects the elements made from every child node, text nodes included, then moves back
        /// to the parent. A childless node gives an empty array.
        /// </summary>
        public SearchFormUIElement[] GetUIChildren(string repoName, XPathNavigator node)
        {
            var children = new List<SearchFormUIElement>();
            if (node.HasChildren && node.MoveToFirstChild())
            {
                try
                {
                    do
                    {
                        children.AddRange(MakeElements(repoName, node));
                    }
                    while (node.MoveToNext());
                }
                finally
                {
                    node.MoveToParent();
                }
            }
            return children.ToArray();
        }

        /// <summary>
        /// Produces at most one element per node. A text node becomes an inline label only when its
        /// text is exactly " - ", with the spaces. Other text nodes, and node types such as
        /// comments, produce nothing. An element node gives exactly one element from GetElement.
        /// </summary>
        private IEnumerable<SearchFormUIElement> MakeElements(string repoName, XPathNavigator node)
        {
            var name = node.LocalName;
            var children = new List<SearchFormUIElement>();
            if (node.NodeType == XPathNodeType.Text)
            {
                string val = node.Value;
                if (val.Equals(" - "))
                {
                    SearchFormUIElement item = new SearchFormUIElement();
                    item.innerText = val;
                    item.type = SearchFormElementType.LABEL;
                    item.cssStyle = "display:inline";
                    children.Add(item);
                }
            }
            if (node.NodeType == XPathNodeType.Element)
            {
                var results = new List<SearchFormUIElement>();
                var tagList = PullTags(node);
                results.Add(GetElement(repoName, tagList[0], node));
                return results;
            }

            return children;
        }

        /// <summary>
        /// Requires at least one submitted key and a Query element under the form root; otherwise
        /// it throws. The token map is loaded from the form root before moving into Query, and the
        /// finally block moves back afterwards. A null query string also throws. Every exception is
        /// logged, then rethrown with throw, which keeps its original stack trace.
        /// </summary>
        [WLWebMethod]
        public string GetSearchQuery(string repoName, string searchFormID, Dictionary<string, string[]> queryValues)
        {
            try
            {
                if (queryValues.Keys.Count > 0)
                {
                    WLConnection conn = GetConnection(repoName);
                    Dictionary<string, string> tokenMap = new Dictionary<string, string>();
                    var nav = GetSearchRootNode(repoName, searchFormID);
                    CustomSearchParser.LoadTokenMap(nav, tokenMap);
                    if (nav.MoveToChild("Query", ""))
                    {
                        try
                        {
                            RootNode rootNode = new RootNode();
                            CustomSearchParser.ParseSearch(nav, rootNode);
                            var query = rootNode.ToQueryString(queryValues, tokenMap);
                            if (query == null)
                            {
                                throw new Exception("Unable to create search query");
                            }
                            return query;
                        }
                        finally
                        {
                            nav.MoveToParent();
                        }
                    }
                    else
                    {
                        throw new Exception("Unable to create search query");
                    }
                }
                else
                {
                    throw new BadRequestException("No input values");
                }

            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                throw;
            }
        }

        /// <summary>
        /// Set by GetSearchFormInfo and read by BuildSortSelectorUI during the same walk.
        /// </summary>
        private string m_searchFormId;
        private string m_repoName;
        /// <summary>
        /// Ids of controls that RequiredFieldValidator elements target, returned so the client can
        /// check them before submitting.
        /// </summary>
        private List<string> requiredControls;

        // The fields above hold one request's form, so an instance serves one request only.
        public override bool IsReusable
        {
            get { return false; }
        }

    }

    /// <summary>
    /// The result of GetSearchFormInfo: the form header, the root UI elements, the required control
    /// ids and whether the results grid is shown.
    /// </summary>
    [Serializable]
    public class SearchFormInfo
    {
        public string name;
        public string description;
        public SearchFormUIElement[] elements;
        public string[] requiredControls;
        public bool displaySearchResultsGrid;
        public string summary;
    }


    /// <summary>
    /// A td cell, which carries colspan beyond the common fields.
    /// </summary>
    public class TDElement : SearchFormUIElement
    {
        public string colspan;
    }

    /// <summary>
    /// An input element, with its HTML type, checked state and validation attributes kept as
    /// strings.
    /// </summary>
    public class InputElement : SearchFormUIElement
    {
        public string resetVal;
        public string inputType;
        public string checkedAtt;
        public string maxlength;
        public string pattern;
    }

    /// <summary>
    /// One node of the rendered form tree. The children array nests cells, options and button-group
    /// inputs under their containers.
    /// </summary>
    public class SearchFormUIElement
    {
        public SearchFormElementType type;
        public string forAtt;
        public string id;
        public string cssClass;
        public string name;
        public string innerText;
        public string value;
        public string cssStyle;
        public string required;
        public string multiple;
        /// <summary>
        /// Depending on the source this holds "selected", "true", the raw attribute, or null.
        /// </summary>
        public string selected;
        public bool isUserInputField;
        public SearchFormUIElement[] children;
    }


}

namespace System.IdentityModel
{
    // The bad request GetSearchQuery throws: Mono's System.IdentityModel lacks the type, which kept the method from loading.
    internal class BadRequestException : Exception { public BadRequestException(string message) : base(message) { } }
}
