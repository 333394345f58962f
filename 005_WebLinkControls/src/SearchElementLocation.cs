/*
 * Lets the user check any number of locations and turns the checked ones into an OR of location
 * terms. Location names are read from the repository on the first request that has a connection
 * and are then kept in view state. OnLoad rebuilds one checkbox per stored name on every request,
 * so postbacks keep the same boxes. GetSearchCommand reads the boxes in that order, and Reset
 * unchecks them all.
 */
using System;
using System.Collections.Generic;
using System.Web.UI.WebControls;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using Util;

namespace WebLinkControls
{
    /// <summary>Search by location</summary>
    internal class SearchElementLocation : SearchElement
    {
        private LiteralControl LocationSelectText;
        /// <summary>
        /// OnLoad fills this in the same order as Locations, and GetSearchCommand and Reset read
        /// only this list.
        /// </summary>
        private List<CheckBox> LocationCheckboxes;
        private HtmlGenericControl CheckboxesDiv;

        internal SearchElementLocation(SearchForm MyForm)
            : base(MyForm)
        {
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            LocationSelectText = new LiteralControl();
            LocationCheckboxes = new List<CheckBox>();
            // The div is a single tab stop with list roles; each checkbox input is taken out of
            // the tab order, and keyboard handling is left to the handler from
            // Wcag.GetColumnListKeydownHandler.
            CheckboxesDiv = new HtmlGenericControl("div");
            CheckboxesDiv.Attributes["class"] = "SearchFormCheckboxesList";
            CheckboxesDiv.Attributes["role"] = "list";
            CheckboxesDiv.Attributes["tabindex"] = "0";
            CheckboxesDiv.Attributes["onkeydown"] = Wcag.GetColumnListKeydownHandler();

            CriteriaDiv.Controls.Add(LocationSelectText);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(CheckboxesDiv);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            LocationSelectText.Text = m_strings.GetString("STR_SELECT_LOCATIONS");

            // put up names
            if (!Page.IsPostBack && m_SearchForm.Connection != null)
            {
                try
                {
                    // A new list is stored before reading, so an exception partway through leaves
                    // the names read so far in view state.
                    Locations = new List<string>();

                    // The using block disposes the reader even when enumeration throws.
                    using (Obnevio.RepositoryAccess.Records.LocationInfoReader lir = Obnevio.RepositoryAccess.Records.Location.EnumAll(m_SearchForm.Connection.Session))
                    {
                        foreach (Obnevio.RepositoryAccess.Records.LocationInfo l in lir)
                        {
                            Locations.Add(l.Name);
                        }
                    }

                }
                catch (Obnevio.RepositoryAccess.ObnevioRepositoryException ex)
                {
                    // A disconnection is reported to the search form before the alert is shown and
                    // the error is logged.
                    if (WebLinkCommon.LFError.IsDisconnected(ex))
                    {
                        m_SearchForm.OnDisconnected(new EventArgs());
                    }
                    Controls.Add(new LiteralControl("<script language=" + "javascript" + ">alert(\"" + ex.Message.JSEscape() + "\");</script>"));
                    WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.Error);
                }
                catch (Exception ex)
                {
                    Controls.Add(new LiteralControl("<script language=" + "javascript" + ">alert(\"" + ex.Message.JSEscape() + "\");</script>"));
                    WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.Error);
                }
            }
            // If no connection existed, Locations stays null in view state and no checkboxes
            // are added.
            foreach (string l in Locations ?? new List<string>())
            {
                HtmlGenericControl div = new HtmlGenericControl("div");
                div.Attributes["class"] = "SearchFormCheckbox";
                div.Attributes["role"] = "listitem";
                CheckboxesDiv.Controls.Add(div);
                CheckBox cb = new CheckBox();
                // The raw name is stored as the checkbox value through XssHelper and read back by
                // GetCheckBoxValue, while the label is HTML-encoded for display only.
                XssHelper.SetCheckBoxValue(cb, l);
                cb.Text = Page.Server.HtmlEncode(l);
                cb.InputAttributes["tabindex"] = "-1";
                div.Controls.Add(cb);
                // The boxes are rebuilt in the same order on each load, so each one gets the same
                // generated ID across postbacks.
                LocationCheckboxes.Add(cb);
            }
        }

        /// <summary>
        /// Keeping the names in view state avoids querying the repository again on postbacks; the
        /// value is null until the first load with a connection.
        /// </summary>
        private List<string> Locations
        {
            get
            {
                return (List<string>)ViewState["Locations"];
            }
            set
            {
                ViewState["Locations"] = value;
            }
        }

        #region Presentation overrides

        internal override string HelpStringKey
        {
            get { return "STR_LOCATION_SEARCH_HELP"; }
        }

        internal override string TitleStringKey
        {
            get{ return "STR_CURRENT_LOCATION"; }
        }

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_CURRENT_LOCATION_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_CURRENT_LOCATION_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
        }

        #endregion

        #region Server-side functions

        internal override SearchType Type
        {
            get
            {
                return StorageKey;
            }
        }

        /// <summary>Used to get a tag we can store searches against</summary>
        internal static SearchType StorageKey
        {
            get
            {
                return SearchType.CurrentLocationSearch;
            }
        }

        internal override string GetSearchCommand()
        {
            // is there anything to add to the command
            bool somethingChecked = false;

            string baseCommand = "(";
            // For example, with "A" and "B" checked the command is ({LFRM:CurrentLocation="A"} |
            // {LFRM:CurrentLocation="B"}), and any quotes in names are doubled.
            foreach (CheckBox c in LocationCheckboxes)
            {
                if (c.Checked)
                {
                    somethingChecked = true;
                    baseCommand += "{LFRM:CurrentLocation=\"" + XssHelper.GetCheckBoxValue(c).Replace("\"", "\"\"") + "\"} | ";
                }
            }
            // The final " | " separator is trimmed before the closing parenthesis is added, and
            // with nothing checked the criterion is an empty string.
            return (somethingChecked) ? baseCommand.Substring(0, baseCommand.Length - " | ".Length) + ")" : "";
        }

        internal override void Reset()
        {
            EnsureChildControls();
            foreach (CheckBox cb in LocationCheckboxes)
            {
                // With every box unchecked, GetSearchCommand returns an empty string.
                cb.Checked = false;
            }
        }

        #endregion
    }
}
