/*
 * Renders a labelled drop-down of sort choices: CreateChildControls builds a label and a select,
 * OnLoad fills the label from the string table and ties it to the select, and SetOptions fills the
 * select from encoded option strings whose chosen value is read back through Value. Value,
 * HasOptions and SetOptions each call EnsureChildControls first, so they work even before the
 * control tree has been built.
 */
using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.UI;
using System.ComponentModel;
using System.Collections.Generic;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
    /// <summary>
    /// A specialized data entry control for specifying the sort options for a FolderBrowser.
    /// </summary>
    [
    ToolboxData("<{0}:SortSelector runat=server></{0}:SortSelector>"),
    DefaultProperty("Text")
    ]
    public class SortSelector : WebControl
    {
        private Internationalizer m_strings;
        private HtmlGenericControl m_label;
        private HtmlSelect m_select;

        protected override void CreateChildControls()
        {
            base.CreateChildControls();
            // The string table is loaded here, so it exists only once child controls are created;
            // OnLoad and SetOptions reach it through EnsureChildControls.
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
            m_label = new HtmlGenericControl("label");
            Controls.Add(m_label);
            m_select = new HtmlSelect();
            m_select.ID = "OptionList";
            Controls.Add(m_select);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            EnsureChildControls();
            // Label holds a string-table key, not display text. The trailing space separates it
            // from the drop-down, and the for attribute uses the select's ClientID so clicking the
            // label focuses the list.
            if (!string.IsNullOrEmpty(Label))
            {
                m_label.InnerText = m_strings.GetString(Label) + " ";
                m_label.Attributes["for"] = m_select.ClientID;
                m_label.Visible = true;
            }
            else
            {
                m_label.Visible = false;
            }
        }

        [
        Bindable(true),
        Category("Appearance"),
        DefaultValue(""),
        Localizable(true)
        ]
        public string Label
        {
            get
            {
                // When nothing is stored in ViewState this returns empty, which makes OnLoad hide
                // the label.
                String Lbl = (String)ViewState["Label"];

                if (Lbl != null)
                {
                    return Lbl;
                }
                else
                {
                    return string.Empty;
                }
            }
            set
            {
                ViewState["Label"] = value;
            }
        }

        public string Value
        {
            get
            {
                EnsureChildControls();
                return m_select.Value;
            }
            set
            {
                EnsureChildControls();
                m_select.Value = value;
            }
        }

        public bool HasOptions
        {
            get
            {
                EnsureChildControls();
                return m_select.Items.Count > 0;
            }
        }

        public void SetOptions(List<string> options)
        {
            EnsureChildControls();
            // Clearing first makes each call replace the previous choices instead of appending to
            // them.
            m_select.Items.Clear();
            foreach (string sopt in options)
            {
                // Each option string is also the item's value. One starting with f shows the rest
                // as its text, so fTitle shows Title. Any other must parse as an integer
                // SystemColumn number whose text comes from EntrySorter.GetColumnName, and a
                // non-numeric one makes int.Parse throw.
                if (sopt.StartsWith("f"))
                {
                    m_select.Items.Add(new ListItem(sopt.Substring(1), sopt));
                }
                else
                {
                    m_select.Items.Add(new ListItem(EntrySorter.GetColumnName((SystemColumn)(int.Parse(sopt)), m_strings), sopt));
                }
            }
        }
    }
}
