using System;
using System.Timers;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using System.Data;
using System.Xml.Serialization;
using System.IO;
using System.Configuration;
using System.Drawing.Design;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Runtime.Serialization;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.Caching;
using Obnevio.RepositoryAccess;
using WebLinkCommon;
using WLConfigUtility;
using Util;
using System.Text;

namespace WebLinkControls
{
  /// <summary>
  /// The SearchForm control is your all-in-one solution to providing search functionality 
  /// in your web app. Using the SearchForm control you can: 
  /// <list type="bullet">
  ///	<item>
  ///		<description>Provide search components which users can use to easily search your Obnevio repositories.</description>
  ///	</item>
  ///	<item>
  ///		<description>Choose which search components you wish to expose your users to or let the users choose which ones they wish to use.</description>
  ///	</item>
  ///	<item>
  ///		<description>Perform the search functionality with very little coding involved.</description>
  ///	</item>
  /// </list>
  /// </summary>
  [ToolboxData("<{0}:SearchForm runat=server></{0}:SearchForm>")]
  [System.ComponentModel.Designer(typeof(WebLinkControls.SearchFormDesigner), typeof(System.ComponentModel.Design.IDesigner))]
  public sealed class SearchForm : ScrollingControl
  {
    /// <summary>
    /// The Enter key (key code 13) runs the search in the browser. Returning false stops the
    /// default submit, and script errors are ignored.
    /// </summary>
    internal static string KeyPressHandler = "if(event.keyCode == 13){" +
             "try{OnExecuteSearch();}catch (x){} return false;}";

    /// <summary>
    /// The connection used to run searches.
    /// </summary>
    public WLConnection Connection;

    /// <summary>
    /// Defaulted to true, this controls whether or not users can customize the search. In most cases, this should be 
    /// left as true.
    /// </summary>
    [DefaultValue(true)]
    [Category("Appearance")]
    public bool AllowCustomization
    {
      get
      {
        return m_ShowCustomizeLink;
      }
      set
      {
        m_ShowCustomizeLink = value;
      }
    }

    /// <summary>
    /// Defaulted to false, this flag when on ignores any search blocks the user may have hidden, and resets them
    /// all to the defaults specified in the UI.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ResetSearchBlocks
    {
      get
      {
        return m_ResetSearchBlocks;
      }
      set
      {
        m_ResetSearchBlocks = value;
      }
    }

    /// <summary>
    /// An error message to display when the user tries to execute the search. Will be empty 
    /// if there's no constraint.
    /// </summary>
    /// <returns></returns>
    public string AllowSearchErrMsg
    {
      get
      {
        // This goes through every field block, visible or hidden, and returns the message of the
        // first one that refuses to run. An empty string means none refused.
        foreach (DictionaryEntry DictItem in m_SearchElements)
        {
          // NOTE: only SearchElementFields support AllowRunSearch checks
          
          SearchElement Element = (SearchElement)DictItem.Value;
          if (Element is SearchElementField)
          {
            SearchElementField FieldElement = (SearchElementField)Element;

            if (!FieldElement.AllowRunSearch())
              return FieldElement.AllowRunErrMsg;
          }
        }

        return string.Empty;
      }
    }

    /// <summary>
    /// Returns whether or not the user's current criteria allows a search to execute.
    /// </summary>
    public bool AllowSearchToRun
    {
      get
      {
        // Only the first visible field block decides the outcome; its AllowRunSearch result is
        // returned right away. If no field block is visible, the search may run.
        foreach (DictionaryEntry DictItem in m_SearchElements)
        {
          // NOTE: only SearchElementFields support AllowRunSearch checks

          SearchElement Element = (SearchElement)DictItem.Value;
          if (Element is SearchElementField && Element.Visible)
          {
            return ((SearchElementField)Element).AllowRunSearch();
          }
        }

        return true;
      }
    }

    /// <summary>
    /// The dynamic field limit passed on to the field search block.
    /// </summary>
    public int DynamicFieldLimit { get; set; }

    private bool m_ShowCustomizeLink = true;
    private bool m_ResetSearchBlocks = false;
    private bool m_ReadCookie = false;

    // a list of the templates, in the form of strings
    // specified by the programmer in the query string of the
    // search form url tag
    private bool m_ShowTemplateDropDown = true;
    private string m_TemplateDisplayed = null;
    private string m_TemplatesInList = null;

    System.Collections.SortedList m_SearchElements;  // The list of all available html blocks available for searching.
    SearchElementText m_TextSearch;

    Internationalizer m_strings;

    private HtmlGenericControl CustomizeDiv;
    private DropDownList CustomizeList;
    private DropDownList RMList;

    private HtmlGenericControl NoSearchCriteria;

    private System.Web.UI.LiteralControl m_CalendarInclude;

    System.Collections.SortedList m_DefaultSearchVisibility = new System.Collections.SortedList();

    /// <summary>
    /// Default constructor which puts WebLink on as a search criteria.
    /// </summary>
    public SearchForm()
    {
      // Default to web link searching stored in repository nodes
      SetIsSearchElementVisible(SearchElementWebLink.StorageKey, true);
    }

    /// <summary>
    /// Executes the search based upon the search form's current parameters.
    /// </summary>
    /// <returns>A Search object that represents the search that was performed.</returns>
    public Obnevio.RepositoryAccess.Search Run()
    {
      Obnevio.RepositoryAccess.Search Results = null;
      try
      {
        // Missing search rights only throw outside cloud mode; in cloud mode the search still goes
        // ahead.
        if( Connection.Session.HasAllFeatureRights(FeatureRights.SearchRepository) == false )
          if (!WLConnectionManager.CloudMode) throw new Exception(m_strings.GetString("STR_YOU_DO_NOT_HAVE_SEARCH_RIGHTS"));

        string query = GetSearchCommand();
        // With no filled-in visible block, the alert is queued as script on a short timer and no
        // search object is created; null tells the caller nothing ran.
        if (query.Length == 0)
        {
          this.Controls.Add(new System.Web.UI.LiteralControl(@"<script language=javascript>
setTimeout(function() {alert(""" + m_strings.GetString("STR_NO_VALID_SEARCH_CRITERIA") + @""");
}, 250);</script>"));
          return null;
        }

        Obnevio.RepositoryAccess.Session session = Connection.Session;
        Results = SearchHelper.CreateSearchObject(session, query);
        // GetSearchHeaderDate prefixes a %, which is stripped here so DateFormat gets only the
        // letters, for example "MDY".
        Results.DateFormat = GetSearchHeaderDate().TrimStart('%'); // remove the %, just add the YMD in that order
      	// BeginRun starts the search; Run returns without waiting for the results.
      	Results.BeginRun(true);
      }
      catch (ObnevioRepositoryException lfError)
      {
        // The disconnect event is raised before the alert so subscribers can react, and null is
        // returned after logging.
        if (LFError.IsDisconnected(lfError))
          OnDisconnected(new EventArgs());

        this.Controls.Add(
          new System.Web.UI.LiteralControl(@"<script language=javascript>setTimeout(function() { alert(""" + ObnevioRepositoryExceptions.GetLocalizedMessage(lfError, m_strings).JSEscape() + @"""); }, 100);</script>"));

        Logger.WriteLogEntry(lfError, WLLogLevel.Error);
        return null;
      }
      catch (Exception e)
      {
        // Other failures are alerted and logged, but Results is still returned. If the failure
        // came after CreateSearchObject, the caller gets a search object that may not have
        // started.
        this.Controls.Add(
          new System.Web.UI.LiteralControl(@"<script language=javascript>setTimeout(function() { alert(""" + e.Message.JSEscape() +@"""); }, 100);</script>"));

        Logger.WriteLogEntry(e, WLLogLevel.Error);
      }

      return Results;
    }
    

    /// <summary>
    /// The cookie is applied at most once per request, as m_ReadCookie is set even when nothing was
    /// read. Each key in the cookie is the integer value of a SearchType, and if the key is present
    /// that block is shown. Blocks missing from the cookie are hidden, so a cookie overrides the
    /// configured defaults unless customization is off or ResetSearchBlocks is set.
    /// </summary>
    private void ReadCookie()
    {
      if (m_ReadCookie == false)
      {
        HttpCookie SearchCookie = Page.Request.Cookies["WLChosenSearches"];
        if( SearchCookie != null && AllowCustomization == true && m_ResetSearchBlocks == false )
        {
          foreach (DictionaryEntry DictItem in m_SearchElements)
          {
            // The SortedList key is cast to int here, so this relies on the keys being SearchType
            // values, which StorageKey provides.
            if (SearchCookie[Convert.ToString((int)DictItem.Key)] != null)
            {
              ((SearchElement)DictItem.Value).Visible = true;

              SetIsSearchElementVisible(((SearchElement)DictItem.Value).Type, true);
              HideChoiceInDropDown(((SearchElement)DictItem.Value).Type);
            }
            else
            {
              ((SearchElement)DictItem.Value).Visible = false;
              SetIsSearchElementVisible(((SearchElement)DictItem.Value).Type, false);
              ShowChoiceInDropDown(((SearchElement)DictItem.Value).Type);
            }
          }
        }
      }

      m_ReadCookie = true;
    }

    /// <summary>
    /// Resets the search fields to their orginal settings. One situation when this method would
    /// be used is if a customer refreshed their search form page and the search results open in
    /// an iframe.
    /// </summary>
    public void Reset()
    {
      Reset(true);
    }

    /// <summary>
    /// Visibility comes from the configured defaults in m_DefaultSearchVisibility, not from the
    /// cookie. SaveChanges false skips writing the cookie, so a first-load reset does not overwrite
    /// the user's saved choices before ReadCookie runs.
    /// </summary>
    private void Reset(bool SaveChanges)
    {
      foreach (DictionaryEntry DictItem in m_SearchElements)
      {
        SearchElement Element = (SearchElement)DictItem.Value;
        if (GetIsSearchElementVisible(Element.Type))
        {
          Element.Visible = true;
          HideChoiceInDropDown(Element.Type);
        }
        else
        {
          Element.Visible = false;
          ShowChoiceInDropDown(Element.Type);
        }

        Element.Reset();
      }
      // SetSearchChoices writes a cookie entry for every visible block and updates the "no search
      // criteria" notice.
      if (SaveChanges) SetSearchChoices();
    }

    /// <summary>
    /// This method will collect all of the additional column names you should add to the search result control if you
    /// want it to display all of the field info searched for in this form. Either this control or the search result control
    /// must be loaded with a connection before you can call this method (as it looks up the current search).
    /// </summary>
    /// <returns>An ArrayList of string field names, which can be added to the search results by calling
    /// SearchResults.AddTemplateField(string) on each one.
    /// </returns>
    public System.Collections.ArrayList GetAdditionalDisplayColumns()
    {
      // Child controls must exist because m_SearchElements is only created in CreateChildControls.
      EnsureChildControls(); // ensure the look up below can succeed correctly!

      System.Collections.ArrayList Result = new System.Collections.ArrayList();

      SearchElementField Element = (SearchElementField)m_SearchElements[SearchType.FieldSearch];
      // Columns are only added when the field block is visible, a template is chosen (ID above
      // zero) and a connection exists; otherwise the list is empty.
      if ((Element.Visible) && (Element.TemplateID > 0) && (Connection != null))
      {
        TemplateInfo TemplateObject = Template.GetInfo(Element.TemplateID, Connection.Session);
        foreach (FieldInfo Info in TemplateObject.Fields)
          Result.Add(Info.Name);
      }
      return Result;
    }


    /// <summary>
    /// Creates controls needed for the search form
    /// </summary>
    protected override void CreateChildControls()
    {
      // The base call must come first because it creates DisplayDiv, which is used right below.
      base.CreateChildControls();
      DisplayDiv.Attributes["class"] = "SearchFormDiv";
      DisplayDiv.Style.Remove(HtmlTextWriterStyle.Overflow);

      m_CalendarInclude = new LiteralControl();
      DisplayDiv.Controls.Add(m_CalendarInclude);

      // The drop-down lists only exist when customization is on. Code below checks them for null,
      // and the empty catch in Hide/ShowChoiceInDropDown absorbs the null access.
      if (m_ShowCustomizeLink == true)
      {
        CustomizeDiv = new HtmlGenericControl("div");
        CustomizeDiv.Attributes["class"] = "SearchFormCustomizeDiv";
        CustomizeDiv.ID = "SearchFormCustomizeDiv";
        CustomizeList = new DropDownList();
        CustomizeList.Attributes["class"] = "SearchFormCustomizeDropDown";
        CustomizeList.SelectedIndexChanged += new EventHandler(CustomizeList_SelectedIndexChanged);
        Wcag.Fix(CustomizeList);

        CustomizeDiv.Controls.Add(CustomizeList);

        RMList = new DropDownList();
        RMList.Attributes["class"] = "SearchFormCustomizeDropDown";
        // Both lists share one handler; it reads the value from the sender, so either list can
        // show a block.
        RMList.SelectedIndexChanged += new EventHandler(CustomizeList_SelectedIndexChanged);
        Wcag.Fix(RMList);

        CustomizeDiv.Controls.Add(RMList);

        DisplayDiv.Controls.Add(CustomizeDiv);
      }

      HtmlGenericControl ElementsDiv = new HtmlGenericControl("div");
      ElementsDiv.Attributes["class"] = "SearchElementsDiv";
      ElementsDiv.ID = "SearchElementsDiv";

      // An optional div, for the text to be displayed if the user hides all of their search elements
      NoSearchCriteria = new HtmlGenericControl("div");
      NoSearchCriteria.Attributes["class"] = "NoSearchCriteria";
      NoSearchCriteria.Attributes["style"] = "display: none";
      NoSearchCriteria.Attributes["aria-hidden"] = "true";
      ElementsDiv.Controls.Add(NoSearchCriteria);

      // SortedList orders blocks by SearchType key, not by the order they are added here. That key
      // order sets the render order, the cookie order and the order parts are joined in the query.
      m_SearchElements = new System.Collections.SortedList();

      m_TextSearch = new SearchElementText(this);

      m_SearchElements[SearchElementWebLink.StorageKey]               = new SearchElementWebLink(this);
      m_SearchElements[SearchElementText.StorageKey]                  = m_TextSearch;
      m_SearchElements[SearchElementName.StorageKey]                  = new SearchElementName(this);
      // The template settings are passed in here. The matching property setters only reach the
      // block once it exists, so values set before this point are carried in through these fields.
      m_SearchElements[SearchElementField.StorageKey]                 = new SearchElementField(this, m_TemplateDisplayed, m_TemplatesInList, m_ShowTemplateDropDown) { DynamicFieldLimit = this.DynamicFieldLimit};
      m_SearchElements[SearchElementIndependentField.StorageKey]      = new SearchElementIndependentField(this, m_TemplateDisplayed, m_TemplatesInList);
      m_SearchElements[SearchElementWithinFolder.StorageKey]          = new SearchElementWithinFolder(this);
      // The volume block is left out in cloud mode, so code that looks it up must allow for a
      // missing entry.
      if (!WLConnectionManager.CloudMode)
        m_SearchElements[SearchElementWithinVolume.StorageKey]        = new SearchElementWithinVolume(this);
      m_SearchElements[SearchElementStickyNote.StorageKey]            = new SearchElementStickyNote(this);
      m_SearchElements[SearchElementCreateDate.StorageKey]            = new SearchElementCreateDate(this);
      m_SearchElements[SearchElementModifyDate.StorageKey]            = new SearchElementModifyDate(this);
      m_SearchElements[SearchElementExtension.StorageKey]             = new SearchElementExtension(this);
      m_SearchElements[SearchElementHasPages.StorageKey]              = new SearchElementHasPages(this);
      m_SearchElements[SearchElementRelationship.StorageKey]          = new SearchElementRelationship(this);
      m_SearchElements[SearchElementTags.StorageKey]                  = new SearchElementTags(this);
      // begin:RMSearchElements
      m_SearchElements[SearchElementSeries.StorageKey]                = new SearchElementSeries(this);
      m_SearchElements[SearchElementPermanent.StorageKey]             = new SearchElementPermanent(this);
      m_SearchElements[SearchElementVital.StorageKey]                 = new SearchElementVital(this);
      m_SearchElements[SearchElementFrozen.StorageKey]                = new SearchElementFrozen(this);
      m_SearchElements[SearchElementCutoff.StorageKey]                = new SearchElementCutoff(this);
      m_SearchElements[SearchElementDispositionType.StorageKey]       = new SearchElementDispositionType(this);
      m_SearchElements[SearchElementDispositionEligibility.StorageKey]= new SearchElementDispositionEligibility(this);
      m_SearchElements[SearchElementLocation.StorageKey]              = new SearchElementLocation(this);
      m_SearchElements[SearchElementDispositionAuthority.StorageKey]  = new SearchElementDispositionAuthority(this);
      // end:RMSearchElements
      m_SearchElements[SearchElementAdvanced.StorageKey]              = new SearchElementAdvanced(this);
      
      foreach (DictionaryEntry DictItem in m_SearchElements)
      {
        SearchElement Element = (SearchElement)DictItem.Value;
        // Every block's dismiss event hides that block and rewrites the cookie and the drop-down
        // state.
        Element.DismissedSearch += new SearchElement.DismissedSearchHandler(SearchElement_DismissedSearch);
        ElementsDiv.Controls.Add(Element);
      }

      DisplayDiv.Controls.Add(ElementsDiv);

      if (this.Page != null)
      {
        // Only the first request applies defaults and then the cookie. Postbacks keep the
        // visibility restored from view state.
        if (this.Page.IsPostBack == false)
        {
          // this makes sure the items are adjusted to match what we want them to be (because of persistence issues between the config utility UI and this code)
          Reset(false);
          ReadCookie();
        }
      }
      else
       {
         // Without a page, all blocks are hidden except the WebLink block, which is shown by
         // default.
         foreach (DictionaryEntry DictItem in m_SearchElements)
         {
           ((SearchElement)DictItem.Value).Visible = false;

           ShowChoiceInDropDown(((SearchElement)DictItem.Value).Type);
         }

         // Init default choice
         ((SearchElement)m_SearchElements[SearchElementWebLink.StorageKey]).Visible = true;
         HideChoiceInDropDown(SearchType.WebLinkSearch);
       }
    }

    /// <summary>
    /// Handles any page-load processing
    /// </summary>
    protected override void OnLoad(EventArgs e)
    {
      base.OnLoad(e);

      m_strings = new Internationalizer();
      m_strings.LoadStrings();
      
      // The blocks and lists must exist before the RM list and the drop-down items are set up
      // below.
      EnsureChildControls();

      if (Connection != null)
      {
        Server server = Connection.Session.Repository.GetServer();
        // The RM drop-down is hidden when the server does not report the Records Management
        // feature.
        if (!server.Features.Contains("Records Management") && RMList != null)
        {
          RMList.Visible = false;
        }
      }

      if( m_CalendarInclude != null )
      {
        string CalendarScript = "function PopupCalendar(b){var a=document.getElementById(b);if(!b||!a){return}var c=window.open(\"calendar8.aspx?date=\"+a.value+\"&tgtID=\"+b,\"Calendar\",\"status=no,resizable=no,top=400,left=400,dependent=yes,alwaysRaised=yes,location=no,menubar=no,width=390,height=235\",true);c.opener=window;c.focus()};";
        
        m_CalendarInclude.Text = String.Format("<script>{0}</script>", 
          CalendarScript
          );
      }

      // Items are added only on the first request; view state keeps them on postback. Each list
      // starts with an empty-valued prompt item, which CustomizeList_SelectedIndexChanged ignores.
      if (this.Page.IsPostBack == false)
      {
        if( CustomizeList != null && RMList != null)
        {
          CustomizeList.Items.Add(new ListItem(m_strings.GetString("STR_CUSTOMIZE_SEARCH"), ""));
          RMList.Items.Add(new ListItem(m_strings.GetString("STR_RECORDS_MANAGEMENT_SEARCH"), ""));

          foreach (DictionaryEntry DictItem in m_SearchElements)
          {
            SearchElement Element = (SearchElement)DictItem.Value;
            if (!SearchElement.IsRMSearch(Element.Type))
            {
              CustomizeList.Items.Add(new ListItem(m_strings.GetString(Element.TitleStringKey), Convert.ToString((int)Element.Type)));
              // Blocks that are already visible are disabled in the list so they cannot be added
              // twice.
              if (GetIsSearchElementVisible(Element.Type))
                HideChoiceInDropDown(Element.Type);
            }
            else
            {
              RMList.Items.Add(new ListItem(m_strings.GetString(Element.TitleStringKey), Convert.ToString((int)Element.Type)));
              if (GetIsSearchElementVisible(Element.Type))
                HideChoiceInDropDown(Element.Type);
            }
          }
        }
        // ReadCookie runs again after the list items exist so the disabled/enabled state can
        // follow the cookie. On a first request CreateChildControls has already set m_ReadCookie,
        // so this call does nothing then.
        ReadCookie();
      }

      NoSearchCriteria.InnerText = m_strings.GetString("STR_NO_SEARCH_CRITERIA_SPECIFIED");
    }
    
    /// <summary>
    /// The folder path to perform a search within.
    /// </summary>
    [Category("Data")]
    public String WithinFolderPath
    {
      get
      {
        EnsureChildControls();
        return ((SearchElementWithinFolder)m_SearchElements[SearchElementWithinFolder.StorageKey]).Path;
      }
      set
      {
        EnsureChildControls();
        ((SearchElementWithinFolder)m_SearchElements[SearchElementWithinFolder.StorageKey]).Path = value;
      }
    }

    /// <summary>
    /// The name of a template to display this form with, regardless of the user's cookie settings. 
    /// If you want to use this property, AllowCustomization
    /// should be set to false, as well, because the user's search customization information will override this, even if it is non blank.
    /// </summary>
    [Category("Appearance")]
    [DefaultValue("")]
    public string TemplateDisplayed 
    {
        get
        {
            return m_TemplateDisplayed;
        }
        set
        {
            // m_SearchElements is null until CreateChildControls runs, so the value is kept in the
            // field and passed in when the block is built.
            if (m_SearchElements != null && m_SearchElements[SearchElementField.StorageKey] != null)
            {
                ((SearchElementField)m_SearchElements[SearchElementField.StorageKey]).TemplateDisplayed = value;
            }
            m_TemplateDisplayed = value;
        }
    }

    /// <summary>
    /// A comma seperated string of template names, which will appear in the search drop down list.
    /// If you set this, all templates will be filtered to only show those templates, and the first item in the list will be selected.
    /// </summary>
    [Category("Appearance")]
    [DefaultValue("")]
    public string TemplatesInList
    {
        get
        {
            return m_TemplatesInList;
        }
        set
        {
            if (m_SearchElements != null && m_SearchElements[SearchElementField.StorageKey] != null)
            {
                ((SearchElementField)m_SearchElements[SearchElementField.StorageKey]).TemplatesInList = value;
            }
            m_TemplatesInList = value;
        }
    }

    /// <summary>
    /// If set to be false, the drop down list will not be visible to users answering the "Find a document based upon..." question. This is usefull if you have
    /// a focused group of templates you wish to have searched upon, and do not wish to have the drop down list overhead.
    /// </summary>
    [Category("Appearance")]
    [DefaultValue(true)]
    public bool TemplateShowDropDownList
    {
        get
        {
            return m_ShowTemplateDropDown;
        }
        set
        {
            if (m_SearchElements != null && m_SearchElements[SearchElementField.StorageKey] != null)
            {
                ((SearchElementField)m_SearchElements[SearchElementField.StorageKey]).ShowTemplateDropDown = value;
            }
            m_ShowTemplateDropDown = value;
        }
    }

    /// <summary>
    /// Defaulted to true, this setting causes the Web Link search choice to be displayed to users. Setting this to false
    /// stops the Web Link search choice from being offered to users.
    /// </summary>
    [DefaultValue(true)]
    [Category("Appearance")]
    public bool ShowWebLink
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.WebLinkSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.WebLinkSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the Text search choice to be displayed to users. Setting this to false
    /// will prevent the Text search from showing up as a choice for the users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowText
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.TextSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.TextSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the Name search choice to be displayed to users. Setting this to false
    /// will prevent the Name search from showing up as a choice for the users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowName
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.NameSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.NameSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the Field search choice to be displayed to users. Setting this to false
    /// will prevent the Field search from showing up as a choice for the users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowField
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.FieldSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.FieldSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the "Within parent folder" search choice to be displayed to users. Setting this to false
    /// will prevent the "Within parent folder" search from showing up as a choice for the users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowWithinFolder
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.WithinFolderSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.WithinFolderSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the "Within volume" search choice to be displayed to users. Setting this to false
    /// will prevent the "Within volume" search from showing up as a choice for the users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowWithinVolume
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.WithinVolumeSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.WithinVolumeSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the Sticky note search choice to be displayed to users. Setting this to false
    /// will prevent the Sticky note search from showing up as a choice for the users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowStickyNote
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.StickyNoteSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.StickyNoteSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the "Creation date" search choice to be displayed to users. Setting this to false
    /// will prevent the "Creation date" search from showing up as a choice for the users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowCreationDate
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.CreateDateSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.CreateDateSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the "Modification date" search choice to be displayed to users. Setting this to false
    /// will prevent the "Modification date" search from showing up as a choice for the users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowModificationDate
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.ModifiedDateSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.ModifiedDateSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the Extension search choice to be displayed to users. Setting this to false
    /// will prevent the Extension search from showing up as a choice for the users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowExtension
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.ExtensionSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.ExtensionSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the "Has page" search choice to be displayed to users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowHasPage
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.HasPagesSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.HasPagesSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the Relationship search choice to be displayed to users. Setting this to false
    /// will prevent the Relationship search from showing up as a choice for the users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowRelationship
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.RelationshipSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.RelationshipSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the "Tags" search choice to be displayed to users. Setting this to false
    /// will prevent the "Tags" search from showing up as a choice for the users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowTags
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.TagSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.TagSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting causes the "Record series" search choice to be displayed to users.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowRecordSeries
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.RecordSeriesSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.RecordSeriesSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting displays a drop down of Yes, True, No, or False -- asking if a document is a "Permanent record".
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowPermanentRecord
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.PermanentSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.PermanentSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting displays a drop down of Yes, True, No, or False -- asking if a document is a "Vital record".
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowVitalRecord
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.VitalSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.VitalSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting displays a drop down of Yes, True, No, or False -- asking if a document is frozen.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowFrozen
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.FrozenSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.FrozenSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting displays a drop down of Yes, True, No, or False -- asking if a document is cutoff.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowCutoff
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.CutoffSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.CutoffSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting lets a user search upon documents disposition instruction status. Setting FindOne causes the search to include
    /// records whose disposition date <= today. Setting FindAll causes search to include only records whose disposition date > today. By selecting 
    /// this search option, the Show Cutoff, Show Permanent, Show Vital, Show Frozen, and Show Location blocks are automatically activated, to include
    /// searching on both records disposed and undisposed.
    ///  </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowDispositionInstruction
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.DispositionInstructionSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.DispositionInstructionSearch, value);
      }
    }

    /// <summary>
    /// Defaulted to false, this setting lets a user search upon documents disposition eligibility. By selecting this search option, 
    /// Show Cutoff block is automatically activated, to indicate whether the document has been cutoff and activating its disposition instruction 
    /// next disposition level.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowDispositionEligibility
    {
        get
        {
            return GetIsSearchElementVisible(SearchType.DispositionEligibilitySearch);
        }
        set
        {
            SetIsSearchElementVisible(SearchType.DispositionEligibilitySearch, value);
        }
    }

    /// <summary>
    /// Defaulted to false, this setting lets a user search upon documents
    /// disposition authority.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowDispositionAuthority
    {
        get
        {
            return GetIsSearchElementVisible(SearchType.DispositionAuthoritySearch);
        }
        set
        {
            SetIsSearchElementVisible(SearchType.DispositionAuthoritySearch, value);
        }
    }

    /// <summary>
    /// Defaulted to false, this setting lets a user search upon documents current location. The user can select carton, truck, or file server.
    /// </summary>
    [DefaultValue(false)]
    [Category("Appearance")]
    public bool ShowLocation
    {
      get
      {
        return GetIsSearchElementVisible(SearchType.CurrentLocationSearch);
      }
      set
      {
        SetIsSearchElementVisible(SearchType.CurrentLocationSearch, value);
      }
    }

    /// <summary>
    /// Cookie writes and drop-down updates only happen when the control is on a page. The notice is
    /// shown when no block is visible and hidden with aria-hidden otherwise.
    /// </summary>
    private void SetSearchChoices()
    {
      bool FoundAVisibleChoice = false;
      foreach (DictionaryEntry DictItem in m_SearchElements)
      {
        if (((SearchElement)DictItem.Value).Visible)
        {
          if (Page != null)
          {
            SetChosenSearch((SearchType)DictItem.Key);
            HideChoiceInDropDown((SearchType)DictItem.Key);
            FoundAVisibleChoice = true;
          }
        }
        else if (!((SearchElement)DictItem.Value).Visible)
        {
          if (Page != null)
          {
            ShowChoiceInDropDown((SearchType)DictItem.Key);
          }

        }
      }
      if (!FoundAVisibleChoice)
      {
        NoSearchCriteria.Attributes["style"] = "";
        NoSearchCriteria.Attributes["aria-hidden"] = "false";
      }
      else
      {
        NoSearchCriteria.Attributes["style"] = "display: none";
        NoSearchCriteria.Attributes["aria-hidden"] = "true";
      }

    }

    private void SearchElement_DismissedSearch(object sender, EventArgs args)
    {
      ((SearchElement)sender).Visible = false;
      SetSearchChoices();
    }

    private void CustomizeList_SelectedIndexChanged(object sender, System.EventArgs e)
    {
      string Choice = ((DropDownList)sender).SelectedValue;

      // The empty value belongs to the prompt item and is ignored. Any other value is the integer
      // of a SearchType.
      if (Choice.Length > 0)
      {
        ((SearchElement)m_SearchElements[(SearchType)Convert.ToInt32(Choice)]).Visible = true;

        SetSearchChoices();

        // Both lists go back to their prompt item so the same block can be picked again and raise
        // the event.
        CustomizeList.SelectedIndex = 0;
        RMList.SelectedIndex = 0;
      }
    }

    /// <summary>
    /// Records a block as chosen in the WLChosenSearches cookie so ReadCookie can restore it on a
    /// later visit. Nothing is written while customization is off or blocks are being reset, which
    /// matches the conditions ReadCookie checks.
    /// </summary>
    private void SetChosenSearch(SearchType Key)
    {
      if (AllowCustomization == true && m_ResetSearchBlocks == false)
      {
        // this try/catch prevents a crash for some unknown reason.
        try
        {
          // Response.Cookies creates a cookie when the name is missing, so the null branch is
          // normally skipped and HttpOnly is left unset on a cookie created that way.
          HttpCookie WLCookie = Page.Response.Cookies["WLChosenSearches"];
          if (WLCookie == null)
          {
            WLCookie = new HttpCookie("WLChosenSearches");
            WLCookie.HttpOnly = true;
            Page.Response.Cookies.Add(WLCookie);
          }

          WLCookie[Convert.ToString((int)Key)] = "chosen";
          // The expiry is renewed for a year every time a block is chosen.
          WLCookie.Expires = DateTime.Now.AddYears(1);

          // azure web sites are exceeding their cookie limit due
          // to an Application path that is two levels deep (folder1/folder2),
          // resulting in duplicate cookies being written. Adjust to
          // put the search cookie in the proper path
          if (Page.Request.Url.Host == "localhost")
            WLCookie.Path = Page.Request.ApplicationPath;
        }
        catch {}
      }
    }
    /// <summary>
    /// A type with no entry counts as hidden.
    /// </summary>
    private bool GetIsSearchElementVisible(SearchType Type)
    {
      return m_DefaultSearchVisibility.ContainsKey(Type) && (bool) m_DefaultSearchVisibility[Type];
    }
    private void SetIsSearchElementVisible(SearchType Type, bool Visible)
    {
      m_DefaultSearchVisibility[Type] = Visible;
    }

    /// <summary>
    /// Failures, including a missing list when customization is off, are swallowed so visibility
    /// changes still go through.
    /// </summary>
    private void HideChoiceInDropDown(SearchType type)
    {
      try
      {
        if (!SearchElement.IsRMSearch(type))
        {
          ListItem Item = CustomizeList.Items.FindByValue(Convert.ToString((int)type));
          if (Item != null)
          {
            Item.Enabled = false;
          }
        }
        else
        {
          ListItem Item = RMList.Items.FindByValue(Convert.ToString((int)type));
          if (Item != null)
          {
            Item.Enabled = false;
          }
        }
      }
      catch { }
    }

    private void ShowChoiceInDropDown(SearchType type)
    {
      try
      {
        if (!SearchElement.IsRMSearch(type))
        {
          ListItem Item = CustomizeList.Items.FindByValue(Convert.ToString((int)type));
          if (Item != null)
          {
            Item.Enabled = true;
          }
        }
        else
        {
          ListItem Item = RMList.Items.FindByValue(Convert.ToString((int)type));
          if (Item != null)
          {
            Item.Enabled = true;
          }
        }
      }
      catch { }
    }

    /// <summary>
    /// This method produces the search command that is needed to send to the search api.
    /// </summary>
    /// <returns>The search command</returns>
    public string GetSearchCommand()
    {
        // Query is always empty at this point, so the following space is never added.
        string Query = String.Empty;

        if (Query.Length > 0)
        {
            Query += " ";
        }

        string strAnd = " & ";
        bool bBuiltItem = false;
        foreach (DictionaryEntry DictItem in m_SearchElements)
        {
            SearchElement Element = (SearchElement)DictItem.Value;
            // GetSearchCommand is called on every block, hidden or not, but only visible blocks
            // with a non-empty command reach the query. A block that throws here stops the whole
            // query from being built.
            string ElementSearchCmd = Element.GetSearchCommand();
            if (Element.Visible && ElementSearchCmd.Length > 0)
            {
                bBuiltItem = true;
                Query += ElementSearchCmd + strAnd;
            }
        }

        // An empty string is the signal Run uses to show the "no valid search criteria" alert
        // instead of searching.
        if (!bBuiltItem)
        {
            // they didn't fill anything out
            return "";
        }

        // Every appended block ends with " & ", so removing the last strAnd.Length characters
        // leaves "A & B & C". This step is reached only when at least one block was appended, so
        // the string is always long enough to trim.
        string FinalQuery = Query.Substring(0, Query.Length - strAnd.Length);

        Logger.WriteLogEntry("Search command: " + FinalQuery, WLLogLevel.InfoMany);
        return FinalQuery;
    }

    // The date format to specify for search results
    public static string GetSearchHeaderDate()
    {
      // Builds a three-letter year/month/day order from the culture's short date pattern, with a
      // leading %. Example: "M/d/yyyy" gives indexes y=4, d=2, m=0, so the SortedList orders M, D,
      // Y and the result is "%MDY". A pattern with no y, d or m gives two keys of -1, and
      // SortedList.Add throws on the duplicate key. Because "m" is matched ignoring case, a minute
      // or month-name token earlier in the pattern would also move M.
      string CultureFormat = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern;
      SortedList<int, string> DateArray = new SortedList<int, string>();

      // Each IndexOf is the sort key, so the letter that appears first in the culture pattern
      // comes first in the output. Two letters can never share a position, so Add only fails when
      // a letter is absent (-1) for more than one of them.
      DateArray.Add(CultureFormat.IndexOf("y", StringComparison.InvariantCultureIgnoreCase), "Y");
      DateArray.Add(CultureFormat.IndexOf("d", StringComparison.InvariantCultureIgnoreCase), "D");
      DateArray.Add(CultureFormat.IndexOf("m", StringComparison.InvariantCultureIgnoreCase), "M");

      // search results should automatically look for the user's locale, but it doesn't appear to work.
      // this way we always know we'll never have a different format.
      string ReturnValue = "%" + DateArray.Values[0] + DateArray.Values[1] + DateArray.Values[2];

      return ReturnValue;
    }
  }
}
