using System;
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.WebControls;
using Obnevio.RepositoryAccess;
using WLConfigUtility;
using WLConfigUtility.SearchFormUtil;

namespace WebLinkControls
{
    /// <summary>
    /// A list input of a custom search form whose items come from the repository: the items of a
    /// basic search or of a list field, shown as a dropdown list or as radio buttons / checkboxes.
    /// The choices are posted under the control's id without its 8-character suffix, the group name
    /// the form's query reads.
    /// </summary>
    internal class DynamicListInput : WebControl
    {
        private Session m_sess;
        private List<KeyValuePair<string, string>> m_items;
        private string m_fieldDefault = "";

        public DynamicListInput(Session sess)
        {
            m_sess = sess;
        }

        /// <summary>Basic, Common or Field, as the compiled form writes it.</summary>
        public string BindType { get; set; }

        /// <summary>The basic search's name or the field's bind value.</summary>
        public string BindValue { get; set; }

        /// <summary>List (a dropdown list) or Buttons.</summary>
        public string ListAppearanceType { get; set; }

        /// <summary>Checkboxes or a multiple list in place of radio buttons or a single list.</summary>
        public bool Multiselect { get; set; }

        /// <summary>The value chosen when the form is first shown.</summary>
        public string Default { get; set; }

        private bool IsButtons
        {
            get { return ListAppearanceType == "Buttons"; }
        }

        /// <summary>The name the choices are posted under.</summary>
        private string GroupName
        {
            get
            {
                // the same 8 characters the custom-search service strips
                return ID != null && ID.Length > 8 ? ID.Substring(0, ID.Length - 8) : ID;
            }
        }

        /// <summary>
        /// The ids of the radio buttons or checkboxes rendered (none for a dropdown list).
        /// </summary>
        public IEnumerable<string> ChildIDs
        {
            get
            {
                var ids = new List<string>();
                if (IsButtons)
                {
                    for (int i = 0; i < Items.Count; i++)
                    {
                        ids.Add(GroupName + "_" + i.ToString());
                    }
                }
                return ids;
            }
        }

        private List<KeyValuePair<string, string>> Items
        {
            get
            {
                if (m_items == null)
                {
                    m_items = new List<KeyValuePair<string, string>>();
                    if (m_sess != null && !string.IsNullOrEmpty(BindType) && !string.IsNullOrEmpty(BindValue))
                    {
                        try
                        {
                            if (BindType == "Basic")
                            {
                                BasicSearchType searchType = (BasicSearchType)Enum.Parse(typeof(BasicSearchType), BindValue);
                                m_items.AddRange(InputListBuilder.GetDefaultList(searchType, m_sess));
                            }
                            else if (BindType == "Field")
                            {
                                m_items.AddRange(InputListBuilder.GetDefaultList(BindValue, m_sess, out m_fieldDefault));
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                        }
                    }
                }
                return m_items;
            }
        }

        /// <summary>
        /// The posted choices on a postback of the form; else the configured default, else the
        /// field's default (for radio buttons and single lists the first item when there is none).
        /// </summary>
        private bool IsChosen(string value, int index, string[] posted)
        {
            if (posted != null)
            {
                return Array.IndexOf(posted, value) >= 0;
            }
            string defaultValue = !string.IsNullOrEmpty(Default) ? Default : m_fieldDefault;
            if (string.IsNullOrEmpty(defaultValue))
            {
                return index == 0 && !Multiselect;
            }
            return value == defaultValue;
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            List<KeyValuePair<string, string>> items = Items;
            string name = GroupName;
            string[] posted = Page != null && Page.IsPostBack ? Page.Request.Form.GetValues(name) : null;
            if (Page != null && Page.IsPostBack && posted == null)
            {
                posted = new string[0];
            }

            if (IsButtons)
            {
                for (int i = 0; i < items.Count; i++)
                {
                    string id = name + "_" + i.ToString();
                    writer.AddAttribute(HtmlTextWriterAttribute.Type, Multiselect ? "checkbox" : "radio");
                    writer.AddAttribute(HtmlTextWriterAttribute.Name, name);
                    writer.AddAttribute(HtmlTextWriterAttribute.Id, id);
                    writer.AddAttribute(HtmlTextWriterAttribute.Value, items[i].Value);
                    if (IsChosen(items[i].Value, i, posted))
                    {
                        writer.AddAttribute(HtmlTextWriterAttribute.Checked, "checked");
                    }
                    writer.RenderBeginTag(HtmlTextWriterTag.Input);
                    writer.RenderEndTag();
                    writer.AddAttribute(HtmlTextWriterAttribute.For, id);
                    writer.RenderBeginTag(HtmlTextWriterTag.Label);
                    writer.WriteEncodedText(items[i].Key);
                    writer.RenderEndTag();
                }
            }
            else
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Name, name);
                writer.AddAttribute(HtmlTextWriterAttribute.Id, name);
                if (Multiselect)
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Multiple, "multiple");
                }
                writer.RenderBeginTag(HtmlTextWriterTag.Select);
                for (int i = 0; i < items.Count; i++)
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Value, items[i].Value);
                    if (IsChosen(items[i].Value, i, posted))
                    {
                        writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected");
                    }
                    writer.RenderBeginTag(HtmlTextWriterTag.Option);
                    writer.WriteEncodedText(items[i].Key);
                    writer.RenderEndTag();
                }
                writer.RenderEndTag();
            }
        }
    }
}
