/*
 * Shows volume checkboxes for a search form and turns the checked ones into a search clause. On
 * the first request it lists volumes through the form's connection, keeps those the user may read,
 * and stores their IDs and names in view state. Every load then rebuilds one checkbox per stored
 * volume. GetSearchCommand ORs the checked volume IDs together, and Reset clears them.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Obnevio.RepositoryAccess;
using WLConfigUtility;
using WebLinkCommon;
using System.Web.UI.HtmlControls;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Resources;
using Util;

namespace WebLinkControls
{
  internal class SearchElementWithinVolume : SearchElement
  {
    private LiteralControl VolumeSelectText;
    private List<CheckBox> VolumeCheckboxes;
    private HtmlGenericControl CheckboxesDiv;

    internal SearchElementWithinVolume(SearchForm MyForm) : base(MyForm) { }

    protected override void CreateChildControls()
    {
      base.CreateChildControls();

      VolumeSelectText = new LiteralControl();
      VolumeCheckboxes = new List<CheckBox>();

      this.CriteriaDiv.Controls.Add(VolumeSelectText);
      this.CriteriaDiv.Controls.Add(new LiteralControl("<br>"));

      this.CheckboxesDiv = new HtmlGenericControl("div");

      this.CheckboxesDiv.Attributes["class"] = "SearchFormCheckboxesList";
      this.CheckboxesDiv.Attributes["role"] = "list";
      this.CheckboxesDiv.Attributes["tabindex"] = "0";
      this.CheckboxesDiv.Attributes["onkeydown"] = Wcag.GetColumnListKeydownHandler();

      this.CriteriaDiv.Controls.Add(this.CheckboxesDiv);
    }

    protected override void OnLoad(EventArgs e)
    {
      base.OnLoad(e);

      this.VolumeSelectText.Text = this.m_strings.GetString("STR_SELECT_VOLUMES");

      // The volumes are queried only on the first request. On a postback the list comes back from
      // view state, so the checkboxes are rebuilt the same way and their posted values can be
      // matched to them.
      if (!this.Page.IsPostBack && this.m_SearchForm.Connection != null)
      {
        try
        {
          using (VolumeInfoReader vir = Volume.EnumAll(this.m_SearchForm.Connection.Session))
          {
            this.Volumes = new Dictionary<int, string>();

            foreach (VolumeInfo vol in vir)
            {
              // see if user has readdocument rights on the repository
              VolumeRights rights = vol.GetEffectiveRights();
              // A volume without the VolumeRead flag is left out and never gets a checkbox.
              if (rights.HasFlag(VolumeRights.VolumeRead))
              {
                this.Volumes.Add(vol.Id, vol.Name);
              }
            }
          }
        }
        catch (ObnevioRepositoryException REx)
        {
          if (LFError.IsDisconnected(REx))
          {
            this.m_SearchForm.OnDisconnected(new EventArgs());
          }

          // The error is shown to the user as a browser alert. The return skips building
          // checkboxes, so this element shows no volumes.
          Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + REx.Message.JSEscape() + "\");</script>"));

          Logger.WriteLogEntry(REx, WLLogLevel.ERROR);
          return;
        }
        catch (Exception Ex)
        {
          Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + Ex.Message.JSEscape() + "\");</script>"));

          Logger.WriteLogEntry(Ex, WLLogLevel.ERROR);
          return;
        }
      }

      // Volumes is null when nothing was stored, for example when there was no connection. The
      // empty fallback then yields no checkboxes.
      foreach (KeyValuePair<int, string> vol in this.Volumes ?? new Dictionary<int, string>())
      {
        HtmlGenericControl div = new HtmlGenericControl("div");

        div.Attributes["class"] = "SearchFormCheckbox";
        div.Attributes["role"] = "listitem";
        CheckboxesDiv.Controls.Add(div);

        CheckBox cb = new CheckBox();
        cb.InputAttributes.Add("value", Convert.ToString(vol.Key));
        // CheckBox writes its Text into the label without encoding, so the volume name is encoded
        // here.
        cb.Text = this.Page.Server.HtmlEncode(vol.Value);
        // The checkboxes are taken out of the tab order. The list container has tabindex 0 and a
        // keydown handler that moves through the items instead.
        cb.InputAttributes["tabindex"] = "-1";
        div.Controls.Add(cb);
        this.VolumeCheckboxes.Add(cb);
      }
    }

    /// <summary>
    /// Backed by view state, so the value stays null until the first-request query assigns it.
    /// </summary>
    private Dictionary<int, string> Volumes
    {
      get
      {
        return (Dictionary<int, string>)this.ViewState["Volumes"];
      }
      set
      {
        this.ViewState["Volumes"] = value;
      }
    }

    internal override string HelpStringKey
    {
      get { return "STR_WITHIN_VOLUME_SEARCH_HELP"; }
    }

    internal override string TitleStringKey
    {
      get { return "STR_WITHIN_VOLUME"; }
    }

    internal override string HelpButtonDescriptionKey
    {
      get { return "STR_WITHIN_VOLUME_SEARCH_HELP_BUTTON_DESCRIPTION"; }
    }

    internal override string CloseButtonDescriptionKey
    {
      get { return "STR_WITHIN_VOLUME_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
    }

    internal override SearchType Type
    {
      get { return StorageKey; }
    }

    internal static SearchType StorageKey
    {
      get { return SearchType.WithinVolumeSearch; }
    }

    /// <summary>
    /// Example: with volumes 1 and 3 checked, the loop builds "({LF:VolID=1} | {LF:VolID=3} | ".
    /// Trimming the trailing separator and closing the bracket gives "({LF:VolID=1} |
    /// {LF:VolID=3})". With nothing checked, the result is an empty string.
    /// </summary>
    internal override string GetSearchCommand()
    {
      bool anySet = false;
      string s = "(";

      foreach (CheckBox cb in this.VolumeCheckboxes)
      {
        if (cb.Checked)
        {
          anySet = true;
          s += "{LF:VolID=" + cb.InputAttributes["value"] + "} | ";
        }
      }

      if (anySet)
      {
        s = s.Substring(0, s.Length - " | ".Length);
        s += ")";
      }
      else
        return "";

      return s;
    }

    internal override void Reset()
    {
      // The checkbox list is created in CreateChildControls, so it must exist before the loop
      // runs. If Reset runs before OnLoad, the list is still empty.
      EnsureChildControls();

      foreach (CheckBox cb in this.VolumeCheckboxes)
      {
        cb.Checked = false;
      }
    }
  }
}
