/*
 * Serializable data classes carry a search form's definition (its elements, constraint tree, sort
 * options and summary) plus related preview and field data, while three internal classes turn form
 * elements into XML. FormElementTable.parseFormElements maps each designer FormElement, whose
 * bind, input and list settings arrive as strings, onto a FormElementText or FormElementInput and
 * converts those strings into enums. FormElementTable.GenerateXml then builds a FormElementTable
 * node with table-level attributes and lays the converted elements out in TableRow and TableCell
 * nodes, passing each one to SearchFormService.GenerateXml for its inner markup. Root nodes come
 * from XmlDocument.CreateNode and are returned without being appended to the document, so the
 * caller must attach them.
 */
using System;
using System.Collections.Generic;
using System.Xml;

using Obnevio.RepositoryAccess;

using WLConfigUtility;


namespace WLWebDesigner
{
    /// <summary>
    /// Serializable container for field values, their FieldType entries and a list of string lists;
    /// the class itself enforces no link between the array lengths.
    /// </summary>
    [Serializable]
    public class FieldData
    {
        public string[] fieldData;
        public FieldType[] fTypes;
        public List<List<string>> listFieldArray;
    }

    [Serializable]
    public class SavedSearchFormData
    {
        public string previewUrl;
        public string searchFormId;
    }

    /// <summary>
    /// Serializable description of a whole search form: identity fields, the elements the form
    /// shows, the top-level nodes of its constraint tree joined by constraintJoinType, and its sort
    /// options.
    /// </summary>
    [Serializable]
    public class SearchFormInfo
    {
        public string id;
        public string name;
        public string description;
        public bool usedNewDesigner;
        public FormElement[] formElements;
        public ConstraintTreeNode[] constraints;
        public string constraintJoinType;
        public string summary; //search form summary
        public SortOption[] sortOptions;
    }

    /// <summary>
    /// One entry of a custom list; parseFormElements turns text into a KeyValuePair key and value
    /// into its value, and FormElementInput writes them as a ListItem's inner text and Value
    /// attribute.
    /// </summary>
    [Serializable]
    public class ListOption
    {
        public string text;
        public string value;
    }

    /// <summary>
    /// Designer-side element description; type selects text or input handling in parseFormElements,
    /// where BindType, InputType and listDisplayType are matched as exact, case-sensitive strings.
    /// </summary>
    [Serializable]
    public class FormElement
    {
        public FormElementType type;
        public string label;
        public string labelFor;
        public string BindType;
        public string BindValue;
        public string InputType;
        public bool UseCustomList;
        public ListOption[] customList;
        /// <summary>
        /// "Checkbox" and "Buttons" give button-style lists and "List" a drop-down; "Checkbox" also
        /// turns a List input into a Checkbox input.
        /// </summary>
        public string listDisplayType;
        public string placeholder;
        /// <summary>
        /// Second default value, read only for DateRange and TimeRange inputs, where it becomes the
        /// End attribute of the Default node.
        /// </summary>
        public string placeholder2;
        public bool required;
        public bool matchWholeWord;
        public bool useWildcards;
        public string cssClass;
        public string cssStyle;
        /// <summary>
        /// Width, maxLength and minLength reach the XML only when greater than zero.
        /// </summary>
        public int width;
        public int maxLength;
        public int minLength;
    }
     

    [Serializable]
    public class SortOption
    {
        public SortOptionType type;
        public int columnNumber;
        public string displayName;
        public bool s_default;
    }

    /// <summary>
    /// Recursive node: children holds nested nodes of the same type, so a constraint tree of any
    /// depth serializes as one object graph.
    /// </summary>
    [Serializable]
    public class ConstraintTreeNode
    {
        public string constraintType;
        public FormElement formElementInput;  // If the constraint is bound to an input
        public string comparisonType;
        public string searchType;
        public string constraintDefinition;
        public bool matchAll;
        public bool matchWholeWord;
        public bool useWildcards;
        public string conditionInput; //If the constraint is a condition for an input
        public string conditionType;
        public string conditionValue;
        public ConstraintTreeNode[] children;
    }

    /// <summary>
    /// Text or label element; a non-empty For makes FormElementTable pair it with the next element
    /// in the same table row.
    /// </summary>
    internal class FormElementText : i_FormElement
    {
        public string Text;
        public string For;
        public string CssClass;
        public string CssStyle;

        public FormElementText(string text, string labelFor)
        {
            this.Text = text;
            For = labelFor;
        }

        /// <summary>
        /// Builds a FormElementText node whose inner text is Text; For, CssClass and CssStyle
        /// become attributes only when non-empty, so unset values leave no empty attributes behind.
        /// </summary>
        public XmlNode GenerateXml(XmlDocument xmldoc)
        {
            XmlNode elementTextRoot = xmldoc.CreateNode(XmlNodeType.Element, "FormElementText", "");
            elementTextRoot.InnerText = Text;
            if (!String.IsNullOrEmpty(For))
            {
                XmlConfigHelper.AddAttribute(xmldoc, elementTextRoot, "For", For);
            }
            if (!String.IsNullOrEmpty(CssClass))
            {
                XmlConfigHelper.AddAttribute(xmldoc, elementTextRoot, "CssClass", CssClass);
            }
            if (!String.IsNullOrEmpty(CssStyle))
            {
                XmlConfigHelper.AddAttribute(xmldoc, elementTextRoot, "CssStyle", CssStyle);
            }
            return elementTextRoot;
        }
    }

    /// <summary>
    /// Input element filled by parseFormElements; m_requiredText and m_listButtonLayout are not set
    /// there, so inputs built that way get the default required text and a button layout of 0.
    /// </summary>
    internal class FormElementInput : i_FormElement
    {
        public BindType m_bindType;
        public string m_bindValue;
        public InputType m_inputType;
        public bool m_required;
        public string m_requiredText;
        public int m_width;
        public int m_minlength;
        public int m_maxlength;
        public bool m_matchWholeWord;
        public bool m_useWildcards;
        public string m_cssClass;
        public string m_cssStyle;
        public string m_default;
        public string m_default2;
        /// <summary>
        /// Key is the option's display text and Value its submitted value, matching how GenerateXml
        /// writes each ListItem.
        /// </summary>
        public List<KeyValuePair<string, string>> m_customList;
        public bool m_useCustomList;
        public ListAppearanceType m_listAppearance;
        public int m_listButtonLayout;

        public FormElementInput()
        {
        }

        /// <summary>
        /// BindType, BindValue, InputType, Required, MatchWholeWord and UseWildcards are written on
        /// every node, with enums written by name; the remaining attributes and the Default node
        /// appear only when set.
        /// </summary>
        public XmlNode GenerateXml(XmlDocument xmldoc)
        {
            XmlNode elementInputRoot = xmldoc.CreateNode(XmlNodeType.Element, "FormElementInput", "");
            XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "BindType", this.m_bindType.ToString());
            XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "BindValue", this.m_bindValue);
            XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "InputType", this.m_inputType.ToString());

            // Required is always present as True or False; RequiredText follows only for required
            // inputs and falls back to Strings.DEFAULT_REQUIRED_TEXT when empty.
            XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "Required", (this.m_required) ? "True" : "False");
            if (this.m_required)
                XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "RequiredText", String.IsNullOrEmpty(this.m_requiredText) ? Strings.DEFAULT_REQUIRED_TEXT : this.m_requiredText);
            // Zero or negative sizes are left out; for example width 0, minLength 0 and maxLength
            // 50 write only MaxLength="50".
            if (this.m_width > 0)
                XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "Width", this.m_width.ToString());
            if (this.m_minlength > 0)
                XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "MinLength", this.m_minlength.ToString());
            if (this.m_maxlength > 0)
                XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "MaxLength", this.m_maxlength.ToString());
            XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "MatchWholeWord", (this.m_matchWholeWord) ? "True" : "False");
            XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "UseWildcards", (this.m_useWildcards) ? "True" : "False");
            if (!String.IsNullOrEmpty(this.m_cssClass))
            {
                XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "CssClass", this.m_cssClass);
            }
            if (!String.IsNullOrEmpty(this.m_cssStyle))
            {
                XmlConfigHelper.AddAttribute(xmldoc, elementInputRoot, "CssStyle", this.m_cssStyle);
            }

            // A Default child is created when either default is non-empty; range inputs split it
            // into Begin and End, each written only when non-empty, while other inputs write
            // m_default as Value and ignore m_default2.
            if (!String.IsNullOrEmpty(this.m_default) || !String.IsNullOrEmpty(this.m_default2))
            {
                XmlNode placeholderRoot = XmlConfigHelper.AddNode(xmldoc, elementInputRoot, "Default");
                if (this.m_inputType == InputType.DateRange || this.m_inputType == InputType.TimeRange)
                {
                    if (!String.IsNullOrEmpty(this.m_default))
                    {
                        XmlConfigHelper.AddAttribute(xmldoc, placeholderRoot, "Begin", this.m_default);
                    }
                    if (!String.IsNullOrEmpty(this.m_default2))
                    {
                        XmlConfigHelper.AddAttribute(xmldoc, placeholderRoot, "End", this.m_default2);
                    }
                }
                else
                {
                    XmlConfigHelper.AddAttribute(xmldoc, placeholderRoot, "Value", this.m_default);
                }
            }

            // The List child is written for every input type, not only lists, recording whether
            // the custom list is used and the appearance enum name.
            XmlNode elementListRoot = XmlConfigHelper.AddNode(xmldoc, elementInputRoot, "List");
            XmlConfigHelper.AddAttribute(xmldoc, elementListRoot, "Definition", (this.m_useCustomList) ? "Custom" : "Default");
            XmlConfigHelper.AddAttribute(xmldoc, elementListRoot, "Input", this.m_listAppearance.ToString());
            // ButtonLayout is written only for button-style lists and skipped for every other
            // appearance.
            if (this.m_listAppearance == ListAppearanceType.Button)
            {
                XmlConfigHelper.AddAttribute(xmldoc, elementListRoot, "ButtonLayout", this.m_listButtonLayout.ToString());
            }
            // Items are emitted only when the custom list is switched on and present, one ListItem
            // per entry in list order.
            if (this.m_useCustomList && this.m_customList != null)
            {
                foreach (KeyValuePair<string, string> listItem in this.m_customList)
                {
                    XmlNode listItemRoot = XmlConfigHelper.AddNode(xmldoc, elementListRoot, "ListItem");
                    XmlConfigHelper.AddAttribute(xmldoc, listItemRoot, "Value", listItem.Value);
                    listItemRoot.InnerText = listItem.Key;
                }
            }

            return elementInputRoot;
        }
    }

    internal class FormElementTable
    {
        protected int m_numColumns;

        protected int m_numRows;

        /// <summary>
        /// Head alignment, CSS class and CSS style are written only when this flag is true.
        /// </summary>
        protected bool m_useHeadColumn;

        protected Alignment m_headAlignment;

        protected string m_headCssClass;

        protected string m_headCssStyle;

        protected string m_cssClass;

        protected string m_cssStyle;

        /// <summary>
        /// Source elements are kept unconverted; each GenerateXml call converts them again.
        /// </summary>
        protected FormElement[] formelements;

        public FormElementTable(int rows, int columns, FormElement[] formElements)
        {
            m_numColumns = columns;
            m_numRows = rows;
            this.formelements = formElements;
        }

        /// <summary>
        /// Leaves the row and column counts at 0, which GenerateXml still writes as Columns="0" and
        /// Rows="0".
        /// </summary>
        public FormElementTable(FormElement[] formElements)
        {
            this.formelements = formElements;
        }

        /// <summary>
        /// Writes table attributes, converts the elements, then emits one TableRow per label pair
        /// or per unpaired element.
        /// </summary>
        public XmlNode GenerateXml(XmlDocument xmldoc)
        {
            XmlNode elementTableRoot = xmldoc.CreateNode(XmlNodeType.Element, "FormElementTable", "");
            XmlConfigHelper.AddAttribute(xmldoc, elementTableRoot, "Columns", this.m_numColumns.ToString());
            XmlConfigHelper.AddAttribute(xmldoc, elementTableRoot, "Rows", this.m_numRows.ToString());
            if (this.m_useHeadColumn)
            {
                XmlConfigHelper.AddAttribute(xmldoc, elementTableRoot, "UseHeadColumn", "True");
                XmlConfigHelper.AddAttribute(xmldoc, elementTableRoot, "HeadAlignment", this.m_headAlignment.ToString());
                if (!String.IsNullOrEmpty(this.m_headCssClass))
                {
                    XmlConfigHelper.AddAttribute(xmldoc, elementTableRoot, "HeadCssClass", this.m_headCssClass);
                }
                if (!String.IsNullOrEmpty(this.m_headCssStyle))
                {
                    XmlConfigHelper.AddAttribute(xmldoc, elementTableRoot, "HeadCssStyle", this.m_headCssStyle);
                }
            }
            if (!String.IsNullOrEmpty(m_cssClass))
            {
                XmlConfigHelper.AddAttribute(xmldoc, elementTableRoot, "CssClass", m_cssClass);
            }
            if (!String.IsNullOrEmpty(m_cssStyle))
            {
                XmlConfigHelper.AddAttribute(xmldoc, elementTableRoot, "CssStyle", m_cssStyle);
            }
            // Because conversion runs on every call, changes made to the FormElement array after
            // construction show up in the next generated XML.
            i_FormElement[] parseElements = this.parseFormElements(this.formelements);
            for (int i = 0; i < parseElements.Length; i++)
            {
                XmlNode tableRowRoot = XmlConfigHelper.AddNode(xmldoc, elementTableRoot, "TableRow");
                // Only a FormElementText with For set and a following element starts a paired row.
                if (parseElements[i] is FormElementText && !String.IsNullOrEmpty(((FormElementText)parseElements[i]).For)
                    && i + 1 < parseElements.Length)
                {
                    // Puts the label and the element after it in two cells of one row; for example
                    // [Text For="q", Input, Text, Input] gives a paired row for elements 0 and 1,
                    // then single spanning rows for 2 and 3.
                    for (int j = i; j < i + 2; j++)
                    {
                        XmlNode tableCellRoot = XmlConfigHelper.AddNode(xmldoc, tableRowRoot, "TableCell");
                        // SearchFormService.GenerateXml receives the converted i_FormElement, not
                        // the designer FormElement.
                        XmlNode innerNode = SearchFormService.GenerateXml(xmldoc, parseElements[j]);
                        tableCellRoot.AppendChild(innerNode);

                    }
                    // Together with the loop's own increment this moves past the partner element
                    // so it is not emitted a second time.
                    i = i + 1;
                }
                else
                {
                    XmlNode tableCellRoot = XmlConfigHelper.AddNode(xmldoc, tableRowRoot, "TableCell");
                    // Unpaired elements, including a labeled text that is last in the array, fill
                    // both columns through ColSpan 2.
                    XmlConfigHelper.AddAttribute(xmldoc, tableCellRoot, "ColSpan", "2");
                    XmlNode innerNode = SearchFormService.GenerateXml(xmldoc, parseElements[i]);
                    tableCellRoot.AppendChild(innerNode);
                }
            }

            return elementTableRoot;
        }

        /// <summary>
        /// Converts each FormElement by its type into a FormElementText or FormElementInput,
        /// keeping input order; the result has the input's length, and entries of any other type
        /// leave null slots at its end.
        /// </summary>
        public i_FormElement[] parseFormElements(FormElement[] formtext)
        {
            i_FormElement[] tmp = new i_FormElement[formtext.Length];
            int tmp_idx = 0;
            foreach (FormElement element in formtext)
            {
                switch (element.type)
                {
                    case FormElementType.FormElementText:
                        {
                       
                            // Display text comes from label and the pairing target from labelFor.
                            FormElementText text = new FormElementText(element.label, element.labelFor);
                            text.CssClass = element.cssClass;
                            text.CssStyle = element.cssStyle;
                            tmp[tmp_idx] = text;
                            tmp_idx++;
                        }
                        break;
                    case FormElementType.FormElementInput:
                        {
                            FormElementInput input = new FormElementInput();
                            // Unrecognized or null BindType strings leave m_bindType at the enum's
                            // default value; the InputType switch below behaves the same way.
                            switch (element.BindType)
                            {
                                case "Field":
                                    input.m_bindType = BindType.Field;
                                    break;
                                case "Basic":
                                    input.m_bindType = BindType.Basic;
                                    break;
                                case "Common":
                                    input.m_bindType = BindType.Common;
                                    break;
                                case "Custom":
                                    input.m_bindType = BindType.Custom;
                                    break;
                            }
                            switch (element.InputType)
                            {
                                case "List":
                                    input.m_inputType = InputType.List;
                                    break;
                                case "ListMulti":
                                    // "ListMulti" has no enum member of its own and maps to
                                    // Checkbox.
                                    input.m_inputType = InputType.Checkbox;
                                    break;
                                case "Date":
                                    input.m_inputType = InputType.Date;
                                    break;
                                case "DateRange":
                                    input.m_inputType = InputType.DateRange;
                                    break;
                                case "Text":
                                    input.m_inputType = InputType.Text;
                                    break;
                                case "Time":
                                    input.m_inputType = InputType.Time;
                                    break;
                                case "TimeRange":
                                    input.m_inputType = InputType.TimeRange;
                                    break;
                            }
                            // A List shown as checkboxes is also made a Checkbox input; this check
                            // overrides the switch above, so it must stay after it.
                            if (element.InputType == "List" && element.listDisplayType == "Checkbox")
                            {
                                input.m_inputType = InputType.Checkbox;
                            }
                            input.m_width = element.width;
                            input.m_minlength = element.minLength;
                            input.m_maxlength = element.maxLength;
                            input.m_matchWholeWord = element.matchWholeWord;
                            input.m_useWildcards = element.useWildcards;
                            input.m_cssClass = element.cssClass;
                            input.m_cssStyle = element.cssStyle;
                            input.m_useCustomList = element.UseCustomList;
                            input.m_bindValue = element.BindValue;
                            // Every input gets a fresh list even when UseCustomList is false;
                            // GenerateXml writes its items only when the flag is set.
                            input.m_customList = new List<KeyValuePair<string, string>>();
                            foreach (ListOption listItem in element.customList)
                            {
                                // An exception while adding one option is logged at ERROR level
                                // and that option is skipped, so the remaining options still load.
                                try
                                {
                                    input.m_customList.Add(new KeyValuePair<string, string>(listItem.text, listItem.value));
                                }
                                catch (Exception e)
                                {
                                    Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                                }
                            }
                            // Only range inputs take placeholder2, and only when it is non-null;
                            // all other inputs keep m_default2 null.
                            if (input.m_inputType == InputType.DateRange || input.m_inputType == InputType.TimeRange)
                            {
                                if (element.placeholder2 != null)
                                {
                                    input.m_default = element.placeholder;
                                    input.m_default2 = element.placeholder2;
                                }
                                else
                                {
                                    input.m_default = element.placeholder;
                                }
                            }
                            else
                            {
                                input.m_default = element.placeholder;
                            }
                            input.m_required = element.required;
                            // "Checkbox" and "Buttons" both give button appearance; any other
                            // value leaves the enum default, which GenerateXml still writes as the
                            // List node's Input attribute.
                            switch (element.listDisplayType)
                            {
                                case "Checkbox":
                                case "Buttons":
                                    input.m_listAppearance = ListAppearanceType.Button;
                                    break;
                                case "List":
                                    input.m_listAppearance = ListAppearanceType.DropDownList;
                                    break;
                            }
                            tmp[tmp_idx] = input;
                            tmp_idx++;
                        }
                        break;
                }

            }
            return tmp;
        }

    }



}
