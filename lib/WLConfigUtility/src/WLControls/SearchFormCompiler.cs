/*
 * Turns a search form's designer XML into the compiled XML that the custom-search page reads.
 * Compile() loads the form's designer path, builds the whole compiled document in memory, and only
 * then writes it unindented as UTF-8. Each Compile(XmlDocument) call resets the shared instance
 * state (the output document, the registered inputs and the used ids). It then registers every
 * FormElementInput before building UI, TokenMap, Query, Summary and SortOptions in that order. The
 * value kind chosen per BindValue in RegisterInput (single control, button group or range) decides
 * the HTML emitted, the token written, the id a label or validator targets and the control
 * attributes a bound constraint carries.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Xml;
using WLConfigUtility;

// The designer's search-form service imports this namespace for the compiler.
namespace WLControls
{
    /// <summary>
    /// Compiles the designer file of a search form (Weblink.SearchFormDesigner) into the file the
    /// custom-search page reads (Weblink.SearchForm/SearchForm with UI, TokenMap, Query, Summary
    /// and SortOptions).
    /// <list type="bullet">
    /// <item>UI: the form as HTML (table, tr, td, label, span, input, select, option, br); inputs
    /// that the page builds as controls carry runat="server"; the search controls (Submit, Reset,
    /// SortSelector, DateInput, DynamicListInput) are in the LfControls namespace and the
    /// RequiredFieldValidator in the WebControls namespace.</item>
    /// <item>Each input gets an id made of the letters and digits of its BindValue; the TokenMap
    /// maps the BindValue (the name constraints, conditions and the summary use) to that control
    /// (ControlID), to a group of buttons (GroupName) or to a range (StartID/EndID).</item>
    /// <item>Query: the constraints joined as the designer's Join says (And/Or, Constraint).</item>
    /// </list>
    /// </summary>
    public class SearchFormCompiler
    {
        public const string COMPILED_ROOT = "Weblink.SearchForm";
        public const string LfNamespace = "http://schemas.obnevio.com/Weblink/8/LfControls";
        /// <summary>
        /// CreateLfControl puts the search controls in LfNamespace; only the required-field
        /// validator uses this second namespace.
        /// </summary>
        public const string WebControlsNamespace = "http://schemas.obnevio.com/Weblink/8/System.Web.UI.WebControls";
        /// <summary>Eight characters the custom-search service strips from a dynamic list's id.</summary>
        public const string DYNAMIC_LIST_SUFFIX = "_DynList";

        private readonly WLSearchForm m_searchForm;
        private XmlDocument m_doc;
        /// <summary>
        /// One entry per distinct BindValue, compared ordinally; the later UI, token and constraint
        /// passes all look inputs up here.
        /// </summary>
        private readonly Dictionary<string, CompiledInput> m_inputs = new Dictionary<string, CompiledInput>(StringComparer.Ordinal);
        /// <summary>
        /// Ids compare case-insensitively, so BindValues "name" and "Name" get the ids "name" and
        /// "Name1".
        /// </summary>
        private readonly HashSet<string> m_ids = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        public SearchFormCompiler(WLSearchForm searchForm)
        {
            m_searchForm = searchForm;
        }

        /// <summary>Compiles the form's designer file into its compiled file.</summary>
        public void Compile()
        {
            XmlDocument designer = new XmlDocument();
            designer.Load(m_searchForm.GetDesignerPath());
            XmlDocument compiled = Compile(designer);
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = false;
            // UTF8Encoding(false) writes no byte-order mark.
            settings.Encoding = new UTF8Encoding(false);
            // The compile above has already finished when the writer opens and overwrites the
            // file, so a compile that throws leaves the existing compiled file untouched.
            using (XmlWriter writer = XmlWriter.Create(m_searchForm.GetCompiledPath(), settings))
            {
                compiled.Save(writer);
            }
        }

        /// <summary>Compiles a designer document.</summary>
        public XmlDocument Compile(XmlDocument designer)
        {
            m_doc = new XmlDocument();
            m_inputs.Clear();
            m_ids.Clear();
            // Reserves the fixed ids of the sort selector and buttons, so a BindValue of
            // "SubmitButton" gets the id "SubmitButton1" instead of clashing.
            m_ids.UnionWith(new string[] { "SortSelector", "SubmitButton", "ResetButton" });

            // The absolute path needs the root to be Weblink.SearchFormDesigner; any other root
            // throws XmlException.
            XmlNode designerForm = designer.SelectSingleNode("/" + WLSearchForm.DESIGNER_ROOT + "/SearchForm");
            if (designerForm == null)
            {
                throw new XmlException("No " + WLSearchForm.DESIGNER_ROOT + "/SearchForm element");
            }
            XmlElement root = m_doc.CreateElement(COMPILED_ROOT);
            m_doc.AppendChild(root);
            XmlElement form = m_doc.CreateElement("SearchForm");
            root.AppendChild(form);
            // The form object's values win, and designer attributes are used only when the
            // property is null. LoadInformation gives SearchName the ID as its fallback, so a
            // loaded form rarely falls through to the designer.
            form.SetAttribute("ID", m_searchForm.ID ?? XmlConfigHelper.GetAttributeValue(designerForm, "ID") ?? string.Empty);
            form.SetAttribute("Name", m_searchForm.SearchName ?? XmlConfigHelper.GetAttributeValue(designerForm, "Name") ?? string.Empty);
            form.SetAttribute("Description", m_searchForm.Description ?? XmlConfigHelper.GetAttributeValue(designerForm, "Description") ?? string.Empty);

            // The inputs are named first, so labels and constraints can point at them.
            foreach (XmlElement input in designerForm.SelectNodes(".//FormElementInput"))
            {
                // ".//" also finds inputs nested inside table cells. Registering them all first
                // lets a label that comes before its input resolve to the input's id.
                RegisterInput(input);
            }

            XmlElement ui = m_doc.CreateElement("UI");
            form.AppendChild(ui);
            XmlNode elements = designerForm.SelectSingleNode("SearchFormElements");
            if (elements != null)
            {
                foreach (XmlNode element in elements.ChildNodes)
                {
                    // Text and comment nodes between elements are passed in too; CompileElement
                    // ignores anything that is not an element.
                    CompileElement(element, ui);
                }
            }

            XmlElement tokenMap = m_doc.CreateElement("TokenMap");
            form.AppendChild(tokenMap);
            // Writes one token for each distinct BindValue, whether or not any constraint uses it.
            foreach (CompiledInput input in m_inputs.Values)
            {
                tokenMap.AppendChild(input.CreateToken(m_doc));
            }

            XmlElement query = m_doc.CreateElement("Query");
            form.AppendChild(query);
            XmlNode constraints = designerForm.SelectSingleNode("SearchConstraints");
            if (constraints != null)
            {
                string join = XmlConfigHelper.GetAttributeValue(constraints, "Join");
                // Join is compared case-insensitively with "Or". A missing or unrecognised Join
                // gives "And". Without a SearchConstraints element the Query stays empty.
                XmlElement joinNode = m_doc.CreateElement(string.Equals(join, ConstraintJoinType.Or.ToString(), StringComparison.OrdinalIgnoreCase) ? "Or" : "And");
                query.AppendChild(joinNode);
                foreach (XmlNode constraint in constraints.ChildNodes)
                {
                    CompileConstraint(constraint, joinNode);
                }
            }

            XmlElement summary = m_doc.CreateElement("Summary");
            XmlNode designerSummary = designerForm.SelectSingleNode("Summary");
            // Only the text is copied, so child markup inside the designer Summary is flattened to
            // its text content.
            summary.InnerText = designerSummary == null ? string.Empty : designerSummary.InnerText;
            form.AppendChild(summary);

            XmlNode sortOptions = designerForm.SelectSingleNode("SortOptions");
            // ImportNode makes a deep copy owned by the compiled document, because nodes of the
            // designer document cannot be appended directly.
            form.AppendChild(sortOptions != null ? m_doc.ImportNode(sortOptions, true) : m_doc.CreateElement("SortOptions"));
            return m_doc;
        }

        #region Inputs

        private void RegisterInput(XmlElement element)
        {
            string bindValue = element.GetAttribute("BindValue");
            if (m_inputs.ContainsKey(bindValue))
            {
                // Only the first FormElementInput with a given BindValue sets its options; later
                // ones reuse its id and kind.
                return;
            }
            CompiledInput input = new CompiledInput();
            input.BindValue = bindValue;
            input.Id = UniqueId(bindValue);
            BindType bindType;
            // Parsing ignores case; a missing or unknown BindType becomes Field, and an unknown
            // InputType becomes Text.
            input.BindType = Enum.TryParse(element.GetAttribute("BindType"), true, out bindType) ? bindType : BindType.Field;
            InputType inputType;
            input.InputType = Enum.TryParse(element.GetAttribute("InputType"), true, out inputType) ? inputType : InputType.Text;
            XmlElement list = element.SelectSingleNode("List") as XmlElement;
            ListAppearanceType appearance;
            // Buttons is true only when the List element's Input attribute parses as Button or
            // Buttons.
            input.Buttons = list != null && Enum.TryParse(list.GetAttribute("Input"), true, out appearance)
                && (appearance == ListAppearanceType.Button || appearance == ListAppearanceType.Buttons);
            // This comparison is exact and case-sensitive: only "Custom" counts, so "custom"
            // yields a dynamic list.
            input.CustomList = list != null && list.GetAttribute("Definition") == "Custom";
            // Only the exact string "True" turns these flags on; "true" does not.
            input.MatchWholeWord = element.GetAttribute("MatchWholeWord") == "True";
            input.UseWildcards = element.GetAttribute("UseWildcards") == "True";
            // The branches are checked in order. A dynamic (non-custom) list is a Group, and so is
            // a custom list shown as buttons. A date or time range is a Range. Everything else is
            // a Control, including a custom list shown as a select.
            if (input.IsList && !input.CustomList)
            {
                // the dynamic list posts its choice under its id without the suffix
                input.Kind = ValueKind.Group;
            }
            else if (input.IsList && input.Buttons)
            {
                input.Kind = ValueKind.Group;
            }
            else if (input.InputType == InputType.DateRange || input.InputType == InputType.TimeRange)
            {
                input.Kind = ValueKind.Range;
            }
            else
            {
                input.Kind = ValueKind.Control;
            }
            m_inputs[bindValue] = input;
        }

        private string UniqueId(string bindValue)
        {
            StringBuilder id = new StringBuilder();
            // Only ASCII letters and digits are kept. For example, "Field:[Due Date]" becomes
            // "FieldDueDate", while an accented letter is dropped.
            foreach (char c in bindValue ?? string.Empty)
            {
                if (c < 128 && char.IsLetterOrDigit(c))
                {
                    id.Append(c);
                }
            }
            // An empty result or a leading digit gets the prefix, so "9 Total" becomes
            // "Input9Total" and an empty BindValue becomes "Input".
            if (id.Length == 0 || char.IsDigit(id[0]))
            {
                id.Insert(0, "Input");
            }
            string baseId = id.ToString();
            string candidate = baseId;
            // Numbering starts at 1 and counts up until a free id is found: "Amount", then
            // "Amount1", "Amount2".
            for (int i = 1; m_ids.Contains(candidate); i++)
            {
                candidate = baseId + i.ToString(CultureInfo.InvariantCulture);
            }
            // The chosen id is recorded so later inputs, including those that differ only in case,
            // get a different one.
            m_ids.Add(candidate);
            return candidate;
        }

        #endregion

        #region UI

        private void CompileElement(XmlNode node, XmlNode parent)
        {
            XmlElement element = node as XmlElement;
            if (element == null)
            {
                return;
            }
            // Unknown element names produce no output.
            switch (element.Name)
            {
                case "FormElementTable":
                    CompileTable(element, parent);
                    break;
                case "FormElementText":
                    CompileText(element, parent);
                    break;
                case "FormElementInput":
                    CompileInput(element, parent);
                    break;
                case "FormElementBreak":
                    parent.AppendChild(m_doc.CreateElement("br"));
                    break;
                case "FormElementSortSelector":
                    {
                        // The selector always uses the id reserved in Compile, and only its Label
                        // is copied from the designer.
                        XmlElement selector = CreateLfControl("SortSelector", "SortSelector");
                        selector.SetAttribute("Label", element.GetAttribute("Label"));
                        parent.AppendChild(selector);
                    }
                    break;
                case "FormElementButton":
                    // Only an Action of exactly "Reset" makes a reset button; any other value, or
                    // none, makes a submit button. The reset text goes into Value and the submit
                    // text into Text.
                    if (element.GetAttribute("Action") == "Reset")
                    {
                        XmlElement reset = CreateLfControl("Reset", "ResetButton");
                        reset.SetAttribute("Value", element.InnerText);
                        parent.AppendChild(reset);
                    }
                    else
                    {
                        XmlElement submit = CreateLfControl("Submit", "SubmitButton");
                        submit.SetAttribute("Text", element.InnerText);
                        parent.AppendChild(submit);
                    }
                    break;
            }
        }

        private void CompileTable(XmlElement table, XmlNode parent)
        {
            XmlElement html = m_doc.CreateElement("table");
            SetCss(html, table);
            parent.AppendChild(html);
            // The head-column styling applies only when UseHeadColumn is exactly "True".
            bool useHead = table.GetAttribute("UseHeadColumn") == "True";
            foreach (XmlElement row in table.SelectNodes("TableRow"))
            {
                XmlElement tr = m_doc.CreateElement("tr");
                html.AppendChild(tr);
                XmlNodeList cells = row.SelectNodes("TableCell");
                for (int i = 0; i < cells.Count; i++)
                {
                    XmlElement cell = (XmlElement)cells[i];
                    XmlElement td = m_doc.CreateElement("td");
                    if (cell.HasAttribute("ColSpan"))
                    {
                        td.SetAttribute("colspan", cell.GetAttribute("ColSpan"));
                    }
                    // Only the first cell of a row with more than one cell is styled as a head.
                    // For example, HeadAlignment "Right" with HeadCssStyle "color:red" gives
                    // "text-align:right;color:red".
                    if (useHead && i == 0 && cells.Count > 1)
                    {
                        string style = table.GetAttribute("HeadCssStyle");
                        string alignment = table.GetAttribute("HeadAlignment");
                        if (!string.IsNullOrEmpty(alignment))
                        {
                            style = "text-align:" + alignment.ToLowerInvariant() + (string.IsNullOrEmpty(style) ? string.Empty : ";" + style);
                        }
                        SetIfPresent(td, "class", table.GetAttribute("HeadCssClass"));
                        SetIfPresent(td, "style", style);
                    }
                    tr.AppendChild(td);
                    foreach (XmlNode child in cell.ChildNodes)
                    {
                        // Recursion lets cells hold any form element, including nested tables.
                        CompileElement(child, td);
                    }
                }
            }
        }

        private void CompileText(XmlElement text, XmlNode parent)
        {
            string target = text.GetAttribute("For");
            XmlElement html;
            if (!string.IsNullOrEmpty(target))
            {
                html = m_doc.CreateElement("label");
                CompiledInput input;
                // A label points at the input's FirstControlId, for example "Amount_Begin" for a
                // range; a For value that matches no BindValue is used as it is.
                html.SetAttribute("for", m_inputs.TryGetValue(target, out input) ? input.FirstControlId : target);
            }
            else
            {
                html = m_doc.CreateElement("span");
            }
            SetCss(html, text);
            // InnerText stores the text escaped, so markup typed in the designer text appears as
            // literal text.
            html.InnerText = text.InnerText;
            parent.AppendChild(html);
        }

        private void CompileInput(XmlElement element, XmlNode parent)
        {
            // Every FormElementInput under the form was registered beforehand, so this lookup
            // finds an entry even for an empty BindValue.
            CompiledInput input = m_inputs[element.GetAttribute("BindValue")];
            XmlElement defaults = element.SelectSingleNode("Default") as XmlElement;
            // The Value attribute of Default is used for single-value inputs and lists; ranges
            // read its Begin and End attributes instead.
            string defaultValue = defaults == null ? null : defaults.GetAttribute("Value");
            XmlElement span = m_doc.CreateElement("span");
            SetCss(span, element);
            parent.AppendChild(span);

            if (input.IsList)
            {
                CompileList(element, input, defaultValue, span);
            }
            else if (input.Kind == ValueKind.Range)
            {
                bool date = input.InputType == InputType.DateRange;
                // The range becomes two controls, such as "Amount_Begin" and "Amount_End". These
                // are the same ids that the token's StartID/EndID and the constraint's
                // ControlID/ControlID2 use.
                span.AppendChild(CreateValueInput(element, input.Id + "_Begin", date, defaults == null ? null : defaults.GetAttribute("Begin")));
                span.AppendChild(m_doc.CreateTextNode(" - "));
                span.AppendChild(CreateValueInput(element, input.Id + "_End", date, defaults == null ? null : defaults.GetAttribute("End")));
            }
            else
            {
                // A Date input becomes a DateInput control; every other input type becomes a plain
                // input element.
                span.AppendChild(CreateValueInput(element, input.Id, input.InputType == InputType.Date, defaultValue));
            }

            // Group inputs (dynamic lists and button lists) never get a validator. For a range,
            // only the begin control is validated, for example with id "Amount_Begin_Required".
            if (element.GetAttribute("Required") == "True" && input.Kind != ValueKind.Group)
            {
                XmlElement validator = m_doc.CreateElement("RequiredFieldValidator", WebControlsNamespace);
                validator.SetAttribute("runat", "server");
                validator.SetAttribute("id", input.FirstControlId + "_Required");
                validator.SetAttribute("ControlToValidate", input.FirstControlId);
                validator.SetAttribute("Display", "Dynamic");
                validator.InnerText = element.GetAttribute("RequiredText");
                span.AppendChild(validator);
            }
        }

        private XmlElement CreateValueInput(XmlElement element, string id, bool date, string defaultValue)
        {
            XmlElement html;
            if (date)
            {
                html = CreateLfControl("DateInput", id);
                SetIfPresent(html, "Value", defaultValue);
                return html;
            }
            html = m_doc.CreateElement("input");
            html.SetAttribute("runat", "server");
            html.SetAttribute("id", id);
            html.SetAttribute("name", id);
            SetIfPresent(html, "value", defaultValue);
            SetIfPresent(html, "maxlength", element.GetAttribute("MaxLength"));
            if (!string.IsNullOrEmpty(element.GetAttribute("MinLength")))
            {
                // For example, a MinLength of 3 gives the pattern ".{3,}", which requires at least
                // three characters.
                html.SetAttribute("pattern", ".{" + element.GetAttribute("MinLength") + ",}");
            }
            if (!string.IsNullOrEmpty(element.GetAttribute("Width")))
            {
                // For example, a Width of 120 gives "width:120px".
                html.SetAttribute("style", "width:" + element.GetAttribute("Width") + "px");
            }
            return html;
        }

        private void CompileList(XmlElement element, CompiledInput input, string defaultValue, XmlElement parent)
        {
            // Checkbox and CheckBoxList allow several choices; List allows one.
            bool multiple = input.InputType == InputType.Checkbox || input.InputType == InputType.CheckBoxList;
            if (!input.CustomList)
            {
                // For example, the id "Status_DynList" matches FirstControlId, so labels and the
                // token's group name Status line up with it.
                XmlElement dynamicList = CreateLfControl("DynamicListInput", input.Id + DYNAMIC_LIST_SUFFIX);
                // The three common bind types map to "Common", Field maps to "Field", and every
                // other bind type maps to "Basic".
                dynamicList.SetAttribute("BindType", IsCommon(input.BindType) ? "Common" : input.BindType == BindType.Field ? "Field" : "Basic");
                dynamicList.SetAttribute("BindValue", input.BindValue);
                dynamicList.SetAttribute("ListAppearanceType", input.Buttons ? "Buttons" : "List");
                dynamicList.SetAttribute("Multiselect", multiple ? "True" : "False");
                SetIfPresent(dynamicList, "Default", defaultValue);
                parent.AppendChild(dynamicList);
                return;
            }

            XmlNodeList items = element.SelectNodes("List/ListItem");
            if (input.Buttons)
            {
                for (int i = 0; i < items.Count; i++)
                {
                    XmlElement item = (XmlElement)items[i];
                    // An item without a Value attribute uses its text as the value.
                    string value = item.HasAttribute("Value") ? item.GetAttribute("Value") : item.InnerText;
                    // The buttons get the ids "Status_0", "Status_1" and so on, and they all share
                    // the name "Status". That matches the token's GroupName, and "_0" is the
                    // FirstControlId a label targets.
                    string id = input.Id + "_" + i.ToString(CultureInfo.InvariantCulture);
                    XmlElement button = m_doc.CreateElement("input");
                    button.SetAttribute("type", multiple ? "checkbox" : "radio");
                    button.SetAttribute("name", input.Id);
                    button.SetAttribute("id", id);
                    button.SetAttribute("value", value);
                    // A radio group with no default checks its first button, so one choice is
                    // always set. Checkboxes are checked only when their value equals the default.
                    if (value == defaultValue || (!multiple && string.IsNullOrEmpty(defaultValue) && i == 0))
                    {
                        button.SetAttribute("checked", "checked");
                    }
                    parent.AppendChild(button);
                    XmlElement label = m_doc.CreateElement("label");
                    label.SetAttribute("for", id);
                    label.InnerText = item.InnerText;
                    parent.AppendChild(label);
                }
                return;
            }

            XmlElement select = m_doc.CreateElement("select");
            // A custom select is a Control kind, so its single id is what the token and
            // constraints use as ControlID.
            select.SetAttribute("runat", "server");
            select.SetAttribute("id", input.Id);
            select.SetAttribute("name", input.Id);
            if (multiple)
            {
                select.SetAttribute("multiple", "multiple");
            }
            foreach (XmlElement item in items)
            {
                XmlElement option = m_doc.CreateElement("option");
                string value = item.HasAttribute("Value") ? item.GetAttribute("Value") : item.InnerText;
                option.SetAttribute("value", value);
                // Only an option whose value exactly equals the default is marked selected; a
                // multi-select can pre-select at most one option this way.
                if (value == defaultValue)
                {
                    option.SetAttribute("selected", "selected");
                }
                option.InnerText = item.InnerText;
                select.AppendChild(option);
            }
            parent.AppendChild(select);
        }

        private XmlElement CreateLfControl(string name, string id)
        {
            XmlElement control = m_doc.CreateElement(name, LfNamespace);
            control.SetAttribute("runat", "server");
            control.SetAttribute("id", id);
            return control;
        }

        private static void SetCss(XmlElement html, XmlElement designer)
        {
            SetIfPresent(html, "class", designer.GetAttribute("CssClass"));
            SetIfPresent(html, "style", designer.GetAttribute("CssStyle"));
        }

        private static void SetIfPresent(XmlElement element, string name, string value)
        {
            if (!string.IsNullOrEmpty(value))
            {
                element.SetAttribute(name, value);
            }
        }

        #endregion

        #region Constraints

        private void CompileConstraint(XmlNode node, XmlNode parent)
        {
            XmlElement constraint = node as XmlElement;
            if (constraint == null)
            {
                return;
            }
            XmlElement compiled;
            switch (constraint.Name)
            {
                case "AndConstraint":
                case "OrConstraint":
                    // Nested groups compile recursively and return early, so And/Or groups never
                    // get condition attributes.
                    compiled = m_doc.CreateElement(constraint.Name == "AndConstraint" ? "And" : "Or");
                    foreach (XmlNode child in constraint.ChildNodes)
                    {
                        CompileConstraint(child, compiled);
                    }
                    parent.AppendChild(compiled);
                    return;
                case "CustomConstraint":
                    compiled = m_doc.CreateElement("Constraint");
                    compiled.SetAttribute("Type", ConstraintSearchType.Custom.ToString());
                    // A custom constraint copies its query text verbatim from
                    // ConstraintDefinition.
                    compiled.SetAttribute("Query", constraint.GetAttribute("ConstraintDefinition"));
                    break;
                case "BoundConstraint":
                    compiled = CompileBoundConstraint(constraint);
                    if (compiled == null)
                    {
                        // A constraint whose input is unknown is dropped, and only a warning is
                        // logged.
                        return;
                    }
                    break;
                default:
                    // Any other element, and any non-element node, adds nothing to the query.
                    return;
            }
            string conditionInput = constraint.GetAttribute("ConditionInput");
            if (!string.IsNullOrEmpty(conditionInput))
            {
                ConditionType conditionType;
                compiled.SetAttribute("ConditionInput", conditionInput);
                compiled.SetAttribute("ConditionType",
                    (Enum.TryParse(constraint.GetAttribute("ConditionType"), true, out conditionType) ? conditionType : ConditionType.NotEmpty).ToString());
                compiled.SetAttribute("ConditionValue", constraint.GetAttribute("ConditionValue"));
            }
            parent.AppendChild(compiled);
        }

        private XmlElement CompileBoundConstraint(XmlElement constraint)
        {
            CompiledInput input;
            // ConstraintInput must match a registered BindValue exactly, because the dictionary
            // compares ordinally.
            if (!m_inputs.TryGetValue(constraint.GetAttribute("ConstraintInput"), out input))
            {
                Logger.WriteLogEntry("Search form " + m_searchForm.ID + ": constraint on unknown input " + constraint.GetAttribute("ConstraintInput"), WLLogLevel.Warning);
                return null;
            }
            XmlElement compiled = m_doc.CreateElement("Constraint");
            ConstraintOperator op;
            if (!Enum.TryParse(constraint.GetAttribute("ComparisonType"), true, out op))
            {
                // A missing or unparsable ComparisonType becomes EqualTo.
                op = ConstraintOperator.EqualTo;
            }
            switch (input.BindType)
            {
                case BindType.Basic:
                case BindType.BasicSearchType:
                case BindType.BasicSearchDropdownList:
                    compiled.SetAttribute("Type", ConstraintSearchType.Basic.ToString());
                    compiled.SetAttribute("SearchName", input.BindValue);
                    break;
                case BindType.Common:
                case BindType.CommonField:
                case BindType.QuickSearch:
                    compiled.SetAttribute("Type", ConstraintSearchType.CommonSearch.ToString());
                    compiled.SetAttribute("SearchName", input.BindValue);
                    break;
                case BindType.Custom:
                case BindType.ObnevioExpression:
                    compiled.SetAttribute("Type", ConstraintSearchType.Custom.ToString());
                    compiled.SetAttribute("Query", input.BindValue);
                    // Custom binds return here, so they carry no Operator, control ids or match
                    // flags; the query is the BindValue itself.
                    return compiled;
                default:
                    compiled.SetAttribute("Type", ConstraintSearchType.Field.ToString());
                    // Field and any other remaining bind type search by field name, unwrapped from
                    // "Field:[...]" when present.
                    compiled.SetAttribute("FieldName", FieldName(input.BindValue));
                    break;
            }
            compiled.SetAttribute("Operator", op.ToString());
            // The value source mirrors the input's token: GroupName for groups, a begin/end pair
            // for ranges, and a single ControlID otherwise.
            switch (input.Kind)
            {
                case ValueKind.Group:
                    compiled.SetAttribute("GroupName", input.Id);
                    break;
                case ValueKind.Range:
                    compiled.SetAttribute("ControlID", input.Id + "_Begin");
                    compiled.SetAttribute("ControlID2", input.Id + "_End");
                    break;
                default:
                    compiled.SetAttribute("ControlID", input.Id);
                    break;
            }
            if (constraint.GetAttribute("MatchAll") == "True")
            {
                compiled.SetAttribute("MatchAll", "True");
            }
            // Each flag is set if either the constraint or the bound input asks for it, and it is
            // written only when true.
            if (constraint.GetAttribute("MatchWholeWord") == "True" || input.MatchWholeWord)
            {
                compiled.SetAttribute("MatchWholeWord", "True");
            }
            if (constraint.GetAttribute("UseWildcards") == "True" || input.UseWildcards)
            {
                compiled.SetAttribute("UseWildcards", "True");
            }
            return compiled;
        }

        private static bool IsCommon(BindType bindType)
        {
            return bindType == BindType.Common || bindType == BindType.CommonField || bindType == BindType.QuickSearch;
        }

        /// <summary>"Field:[Amount]" gives "Amount"; any other bind value is taken as the field name.</summary>
        private static string FieldName(string bindValue)
        {
            if (bindValue.StartsWith("Field:[", StringComparison.Ordinal) && bindValue.EndsWith("]", StringComparison.Ordinal))
            {
                // An empty bracket such as "Field:[]" gives an empty field name.
                return bindValue.Substring(7, bindValue.Length - 8);
            }
            return bindValue;
        }

        #endregion

        /// <summary>
        /// Control is one control id, Group is a name shared by several posted inputs, and Range is
        /// a pair of begin/end controls.
        /// </summary>
        private enum ValueKind
        {
            Control,
            Group,
            Range
        }

        private class CompiledInput
        {
            public string BindValue;
            public string Id;
            public BindType BindType;
            public InputType InputType;
            public bool Buttons;
            public bool CustomList;
            public bool MatchWholeWord;
            public bool UseWildcards;
            public ValueKind Kind;

            public bool IsList
            {
                // Checkbox counts as a list together with List and CheckBoxList, so it is compiled
                // by CompileList.
                get { return InputType == InputType.List || InputType == InputType.Checkbox || InputType == InputType.CheckBoxList; }
            }

            /// <summary>The control a label or validator points at.</summary>
            public string FirstControlId
            {
                get
                {
                    // The checks run in order. A range points at its begin control, a dynamic list
                    // at its suffixed control, and a custom button group at its first button "_0".
                    // A custom select or plain input points at its own id.
                    if (Kind == ValueKind.Range)
                    {
                        return Id + "_Begin";
                    }
                    if (IsList && !CustomList)
                    {
                        return Id + DYNAMIC_LIST_SUFFIX;
                    }
                    return Kind == ValueKind.Group ? Id + "_0" : Id;
                }
            }

            public XmlElement CreateToken(XmlDocument doc)
            {
                XmlElement token = doc.CreateElement("Token");
                token.SetAttribute("Name", BindValue);
                // The token's attributes follow the same kind rules as the bound constraint's, so
                // the page can resolve a BindValue used in constraints, conditions or the summary
                // to the same controls.
                switch (Kind)
                {
                    case ValueKind.Group:
                        token.SetAttribute("GroupName", Id);
                        break;
                    case ValueKind.Range:
                        token.SetAttribute("StartID", Id + "_Begin");
                        token.SetAttribute("EndID", Id + "_End");
                        break;
                    default:
                        token.SetAttribute("ControlID", Id);
                        break;
                }
                return token;
            }
        }
    }
}
