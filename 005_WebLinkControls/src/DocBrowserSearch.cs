/*
 * Renders a top-bar search: a text box, a menu to pick the current folder or the whole repository,
 * a submit image button and two hidden fields. OnInit builds the children so that posted values
 * and the button click reach them. OnLoad localizes text and sets IDs, and OnPreRender adds the
 * client script. That script makes Enter submit, toggles the menu and writes the chosen item's
 * index into the hidden location field. A click only sets a flag; the host calls RaiseEvents to
 * fire SearchButtonClick and RunSearch to build and start a Search from the current field values.
 */
using System;
using System.Web;
using System.Web.Script.Serialization;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{

  /// <summary>
  /// Search input and advanced search button to be used in the top bar.
  /// </summary>
  public class DocBrowserSearch : Control
  {
    /// <summary>
    /// Internationalizer that will load this control's resource strings.
    /// </summary>
    private Internationalizer m_strings = null;
    private TextBox SearchInputBox = new TextBox();
    private HtmlGenericControl SearchLocationDropDownContainer = new HtmlGenericControl("div");
    private BulletedList SearchLocationDropDown = new BulletedList();
    private WLConnection m_conn = null;
    private ImageButton SearchButton = new SubmitImageButton();
    /// <summary>
    /// Holds the folder ID that CurrentFolder reads and writes; the client can fill it as a hidden
    /// input.
    /// </summary>
    private HtmlInputHidden SearchFolderID = new HtmlInputHidden();
    /// <summary>
    /// Holds the position of the chosen menu item, written by the client script and read by
    /// HiddenSelectedIndex.
    /// </summary>
    private HiddenField SearchLocationHidden = new HiddenField();
    /// <summary>
    /// Set by the button's Click handler during postback event handling and read by RaiseEvents.
    /// </summary>
    private bool m_searchButtonClicked = false;

    /// <summary>
    /// Must be set before the instance RunSearch, which passes it on to open the folder and create
    /// the search.
    /// </summary>
    public WLConnection Connection
    {
      set { this.m_conn = value; }
      get { return this.m_conn; }
    }

    /// <summary>
    /// Gets or sets whether the browser should return results if they don't match all terms, returning items with only
    /// one match by default.
    /// </summary>
    public bool AllowPartialMatches { get; set; }

    public DocBrowserSearch()
    {
      // Partial matches are on by default, so a result needs to match only one term unless the
      // host clears this.
      AllowPartialMatches = true;
    }

    protected override void OnLoad(EventArgs e)
    {
      base.OnLoad(e);

      // m_strings is assigned only here, so LoadingJS and the instance RunSearch depend on OnLoad
      // having run first.
      m_strings = new Internationalizer();
      m_strings.LoadStrings();

      // Ensures the two menu items exist before Items[0] and Items[1] are indexed below.
      EnsureChildControls();

      SearchLocationDropDownContainer.Attributes["title"] = m_strings.GetString("STR_CHOOSE_SEARCH_LOCATION");
      SearchLocationDropDownContainer.Attributes["class"] = "SearchLocationDropDownContainer";
      SearchLocationDropDownContainer.Attributes["tabindex"] = "0";
      SearchLocationDropDownContainer.Attributes["role"] = "menu";
      SearchLocationDropDownContainer.Attributes["aria-hidden"] = "false";


      SearchInputBox.ID = "searchBox";
      SearchInputBox.Attributes["aria-label"] = m_strings.GetString("STR_SEARCH");

      SearchLocationDropDown.ID = "SearchLocationDropDown";
      SearchLocationDropDown.Attributes["class"] = "SearchLocationDropDownList";
      SearchLocationDropDown.Attributes["tabindex"] = "0";
      SearchLocationDropDown.Attributes["role"] = "group";
      SearchLocationDropDown.Attributes["aria-hidden"] = "true";
      SearchLocationDropDown.Attributes["aria-required"] = "true";

      // Replaces the English defaults from CreateChildControls with localized text; this assumes
      // exactly that item order.
      SearchLocationDropDown.Items[0].Text = m_strings.GetString("STR_CURRENT_FOLDER");
      SearchLocationDropDown.Items[1].Text = m_strings.GetString("STR_ENTIRE_REP");

      for (int i = 0; i < SearchLocationDropDown.Items.Count; i++)
      {
        ListItem item = SearchLocationDropDown.Items[i];
        item.Attributes["title"] = item.Text;
        item.Attributes["role"] = "menuitemradio";
        item.Attributes["aria-checked"] = "false";
        // IDs opt0 and opt1 are what the client script copies into aria-activedescendant when an
        // item is chosen.
        item.Attributes["ID"] = "opt" + i.ToString();
      }
      SearchLocationHidden.ID = "searchLoc";
      SearchLocationHidden.EnableViewState = true;
      SearchFolderID.ID = "searchFolderID";
      SearchButton.ID = "searchButton";
      SearchButton.Attributes["class"] = SearchButton.Attributes["class"] + "btn btn-primary TopBarSearchSubmitButton";
      SearchButton.AlternateText = m_strings.GetString("STR_SEARCH");
      SearchButton.ImageUrl = Page.ResolveUrl(@"~\images\search.png");
      // ShowSearchRunning is the global function defined by LoadingJS, so clicking shows a loading
      // box before the form is sent.
      SearchButton.OnClientClick = "ShowSearchRunning();";

      // Type and key make this a single registration per page; the final true wraps the code in
      // script tags.
      Page.ClientScript.RegisterClientScriptBlock(typeof(DocBrowserSearch), "loading", this.LoadingJS, true);
    }

    protected override void OnInit(EventArgs e)
    {
      base.OnInit(e);
      // Creating the children at init puts the hidden fields, the text box and the button in the
      // tree before postback data is loaded, so their posted values and the Click event are
      // applied.
      EnsureChildControls();
    }

    public String PostBackUrl
    {
      // Setting this sends the button's postback to another page instead of the current one.
      set { SearchButton.PostBackUrl = value; }
      get { return SearchButton.PostBackUrl; }
    }

    protected override void CreateChildControls()
    {
      base.CreateChildControls();

      // create dropdown list items for location select
      SearchLocationDropDownContainer.Controls.Add(SearchLocationDropDown);
      // The child fields live as long as the control, so this guard keeps the list at two items if
      // CreateChildControls runs again. Each item's value is its SearchLocationIndex as an integer
      // string.
      if (SearchLocationDropDown.Items.Count == 0)
      {
        SearchLocationDropDown.Items.Add(new ListItem("Current Folder Only", ((int)SearchLocationIndex.CurrentFolder).ToString()));
        SearchLocationDropDown.Items.Add(new ListItem("All folders", ((int)SearchLocationIndex.EntireRepository).ToString()));
      }
      SearchLocationDropDown.DisplayMode = BulletedListDisplayMode.LinkButton;
      // This English title is replaced by the localized one in OnLoad.
      SearchLocationDropDownContainer.Attributes["title"] = "Choose search location";

      // add controls
      Controls.Add(SearchLocationDropDownContainer);
      Controls.Add(SearchInputBox);
      Controls.Add(SearchLocationHidden);
      Controls.Add(SearchButton);
      Controls.Add(SearchFolderID);

      SearchButton.Click += delegate(object sender, ImageClickEventArgs e)
      {
        // Only records the click; the event is raised later, when the host calls RaiseEvents.
        m_searchButtonClicked = true;
      };
  }

    /// <summary>
    /// This method will set up the javascript for entering the search terms before the page is actually rendered.
    /// </summary>
    protected override void OnPreRender(EventArgs e)
    {
      // Built at PreRender so that every embedded ClientID is final. Enter (13 or 10) in the text
      // box focuses and clicks the search button and cancels the key. Click, Enter or Space on the
      // menu container toggles its active class. Choosing an li stores its position in the hidden
      // field and moves aria-checked and aria-activedescendant to it. window.opts is a global list
      // of the menu's li elements.
      string selectDeselectJS = "<script>\r\n" +

            // handle submitting on enter in search term input box
            "            function Browse_SubmitOnEnter(event)\r\n" +
            "            {\r\n" +
            "                var e = event || window.event;\r\n" +
            "                var code = e.charCode || e.keyCode;\r\n" +
            "                if (code == 13 || code == 10)\r\n" +
            "                {\r\n" +
            "                    var searchBttn = $(\'#" + SearchButton.ClientID + "\')[0];\r\n" +
            "                    if(searchBttn) { searchBttn.focus(); searchBttn.click(); }\r\n" +
            "                    if(e.preventDefault) { e.preventDefault(); }\r\n" +
            "                    if(e.stopPropagation) { e.stopPropagation(); }\r\n" +
            "                    if(e.returnValue) { e.returnValue = false; }\r\n" +
            "                    return false;\r\n" +
            "                }\r\n" +
            "            }\r\n" +
            "            $(\'#" + SearchInputBox.ClientID + "\')[0].onkeydown = Browse_SubmitOnEnter;\r\n" +
            "            $(\'#" + SearchInputBox.ClientID + "\')[0].onkeypress = Browse_SubmitOnEnter;\r\n" +

            // wait until document is loaded to attach rest of handlers
            "\r\n" +
            "            $(document).ready(function () {\r\n" +
            "\r\n" +
            "                /////////////////////////////////////////////////////////\r\n" +
            "                // show dropdown when dropdown arrow is selected\r\n" +
            "                /////////////////////////////////////////////////////////\r\n" +
            "\r\n" +
            "                function ShowDropDownOnEnterOrSpace(event)\r\n" +
            "                {\r\n" +
            "                    var e = event || window.event;\r\n" +
            "                    var code = e.charCode || e.keyCode;\r\n" +
            "                    if (code == 13 || code == 10 || code == 32)\r\n" +
            "                    {\r\n" +
            "                        return ShowDropDown(event);\r\n" +
            "                    }\r\n" +
            "                }\r\n" +
            "                function ShowDropDown(event)\r\n" +
            "                {\r\n" +
            "                    $(\'#" + SearchLocationDropDownContainer.ClientID + "\').toggleClass(\'active\');\r\n" +
            "                    $(\'#" + SearchLocationDropDown.ClientID + "\').attr(\'aria-hidden\', \'false\');\r\n" +
            "                    return false;\r\n" +
            "                }\r\n" +
            "\r\n" +
            "                // attach handlers to dropdown arrow\r\n" +
            "                $(\'#" + SearchLocationDropDownContainer.ClientID + "\')[0].onclick = ShowDropDown;\r\n" +
            "                $(\'#" + SearchLocationDropDownContainer.ClientID + "\')[0].onkeydown = ShowDropDownOnEnterOrSpace;\r\n" +
            "                $(\'#" + SearchLocationDropDownContainer.ClientID + "\')[0].onkeypress = ShowDropDownOnEnterOrSpace;\r\n" +
            "\r\n" +
            "                /////////////////////////////////////////////////////////\r\n" +
            "                // set search location when dropdown item is selected\r\n" +
            "                /////////////////////////////////////////////////////////\r\n" +
            "\r\n" +
            "                function SetSearchLocationOnEnterOrSpace(event)\r\n" +
            "                {\r\n" +
            "                    var e = event || window.event;\r\n" +
            "                    var code = e.charCode || e.keyCode;\r\n" +
            "                    /* console.log(code); */\r\n" +
            "                    if (code == 13 || code == 10 || code == 32)\r\n" +
            "                    {\r\n" +
            "                        return SetSearchLocation($(this));\r\n" +
            "                    }\r\n" +
            "                }\r\n" +
            "                function SetSearchLocationOnClick(event)\r\n" +
            "                {\r\n" +
            "                    return SetSearchLocation($(this));\r\n" +
            "                }\r\n" +
            "                function SetSearchLocation(element)\r\n" +
            "                {\r\n" +
            "                    // get rid of selected class on old selection\r\n" +
            "                    var selIndex = $(\'#" + SearchLocationHidden.ClientID + "\')[0].value;\r\n" +
            "                    if (selIndex)\r\n" +
            "                    {\r\n" +
            "                        var sel = window.opts.item(parseInt(selIndex));\r\n" +
            "                        $(sel).attr(\'aria-checked\', \'false\');\r\n" +
            "                    }\r\n" +
            "                    // store this as the selected item and add selected class to it\r\n" +
            "                    $(\'#" + SearchLocationHidden.ClientID + "\')[0].value = element.index();\r\n" +
            "                    selIndex = $(\'#" + SearchLocationHidden.ClientID + "\')[0].value;\r\n" +
            "                    var sel = window.opts.item(parseInt(selIndex));\r\n" +
            "                    $(sel).attr(\'aria-checked\', \'true\');\r\n" +
            "                    $(\'#" + SearchLocationDropDown.ClientID + "\').attr(\'aria-activedescendant\', $(sel).attr(\'id\'));\r\n" +
            "                }\r\n" +
            "\r\n" +
            "                // attach handlers to all of the dropdown items\r\n" +
            "                window.opts = $(\'#" + SearchLocationDropDownContainer.ClientID + "\')[0].getElementsByTagName(\'li\');\r\n" +
            "                for (i = 0; i < window.opts.length; i++)\r\n" +
            "                {\r\n" +
            "                    window.opts.item(i).onclick = SetSearchLocationOnClick;\r\n" +
            "                    window.opts.item(i).onkeydown = SetSearchLocationOnEnterOrSpace;\r\n" +
            "                    window.opts.item(i).onpress = SetSearchLocationOnEnterOrSpace;\r\n" +
            "                }\r\n" +
            "                // by default, select \'current folder\'\r\n";
      // Runs on every page load at document ready, so the hidden field starts at CurrentFolder
      // whatever was posted. The value is used as an li position, which matches only while that
      // enum integer equals the item's place in the list.
      selectDeselectJS += "                $(\'#" + SearchLocationHidden.ClientID + "\')[0].value = " + ((int)SearchLocationIndex.CurrentFolder).ToString() + ";\r\n";
      selectDeselectJS +=
            "                var selIndex = $(\'#" + SearchLocationHidden.ClientID + "\')[0].value;\r\n" +
            "                var sel = window.opts.item(parseInt(selIndex));\r\n" +
            "                $(sel).attr(\'aria-checked\', \'true\');\r\n" +
            "                $(\'#" + SearchLocationDropDown.ClientID + "\').attr(\'aria-activedescendant\', $(sel).attr(\'id\'));\r\n" +
            "            });\r\n" +
            "\r\n" +
            "            </script>";


      //Hack to get the dropdown to work
      LiteralControl script = new LiteralControl(selectDeselectJS);
      // Added as the last child, so the script renders after the elements it looks up by ID.
      Controls.Add(script);

      base.OnPreRender(e);

    }

    /// <summary>
    /// Defines a global ShowSearchRunning that adds a spinner and a message at the top of the body,
    /// with its left edge at half the body width minus 80px. The message is serialized into a
    /// quoted JavaScript string literal. Any script error inside is swallowed.
    /// </summary>
    private string LoadingJS
    {
      get
      {
        string ShowSearchRunning = @"
                var ShowSearchRunning = function()
			    {
                    try{
				        var LoadingBox = document.createElement('div');
				        LoadingBox.className = 'SearchLoadingBox';
				        LoadingBox.style.left = (document.body.clientWidth / 2 - 80) + 'px';
				        var SpinnerIcon = document.createElement('div');
				        SpinnerIcon.className = 'SpinnerIconSmall Spin';
                        SpinnerIcon.style.marginRight = '5px';
				        LoadingBox.appendChild(SpinnerIcon);
				        var MessageDiv = document.createElement('div');
                        MessageDiv.style.display = 'inline-block';
				        MessageDiv.appendChild(document.createTextNode(" + new JavaScriptSerializer().Serialize(m_strings.GetString("STR_RETRIEVING_SEARCH_RESULTS")) + @"));
			            LoadingBox.appendChild(MessageDiv);

				        document.body.insertBefore(LoadingBox, document.body.firstChild);
                    } catch (x){}
			    }
                ";
        return ShowSearchRunning;
      }
    }

    public event EventHandler SearchButtonClick;

    public void RaiseEvents()
    {
      // Fires only when this request's postback clicked the button and at least one handler is
      // attached.
      if (m_searchButtonClicked && SearchButtonClick != null)
      {
        SearchButtonClick(this, EventArgs.Empty);
      }
    }

    public int CurrentFolder
    {
      // An empty field gives the integer of SearchLocationIndex.EntireRepository; other text goes
      // through Int32.Parse, which throws on anything non-numeric.
      get
      {
        if (!String.IsNullOrEmpty(SearchFolderID.Value))
          return Int32.Parse(SearchFolderID.Value);
        else
          return (int)SearchLocationIndex.EntireRepository;
      }
      set { SearchFolderID.Value = value.ToString(); }
    }

    public string SearchTerm
    {
      get { return SearchInputBox.Text; }
      set { SearchInputBox.Text = value; }
    }

    public bool HideFolderSelect
    {
      get
      {
        // Hidden means the container's inline display style is exactly "none".
        return (SearchLocationDropDownContainer.Style[HtmlTextWriterStyle.Display] == "none");
      }
      set
      {
        SearchLocationDropDownContainer.Style[HtmlTextWriterStyle.Display] = value ? "none" : "";
      }
    }

    public int HiddenSelectedIndex
    {
      get 
      {
        // An empty field, such as one never posted, counts as EntireRepository; other text is
        // parsed as a 16-bit integer.
        if (String.IsNullOrEmpty(SearchLocationHidden.Value))
        {
          return (int)SearchLocationIndex.EntireRepository;
        }
        return Int16.Parse(SearchLocationHidden.Value);
      }
      set 
      {
        SearchLocationHidden.Value = value.ToString(); ;
      }
    }
    /// <summary>
    /// Executes a search using the current search criteria and returns the search object.
    /// </summary>
    public Search RunSearch()
    {
      // A hidden menu forces a whole-repository search, whatever the hidden field holds.
      int locationIndex = HideFolderSelect ? ((int)SearchLocationIndex.EntireRepository) : HiddenSelectedIndex;
      return RunSearch(m_strings, SearchInputBox.Text, locationIndex, Connection, CurrentFolder, AllowPartialMatches);
    }

    /// <summary>
    /// Executes a search using the provided parameters and returns the search object.
    /// </summary>
    public static Search RunSearch(
      Internationalizer strings,
      string searchterms,
      int locationIndex,
      WLConnection conn,
      int folderID,
      bool allowPartialMatches
    )
    {
      Search searchObj = SearchHelper.CreateSearchObject(conn.Session);
      SearchPhraseProcessor processor = new SearchPhraseProcessor(strings);
      // The phrase processor needs the current request's Page, so this works only while a page is
      // handling the request.
      searchObj.Command = processor.ProcessPhrase(searchterms, conn, (Page)HttpContext.Current.Handler, allowPartialMatches);
            
      if ((SearchLocationIndex)locationIndex == SearchLocationIndex.CurrentFolder)
      {
        // Follows shortcuts, so a shortcut's ID resolves to its target folder's path.
        EntryInfo folderInfo = conn.OpenEntries.GetEntry(folderID, OpenOption.UseCached, ShortcutOption.FollowShortcut);
        // Doubled braces are literal in string.Format: with command X and path \Docs the result is
        // (X) & {LF:LOOKIN="\Docs"}.
        searchObj.Command = string.Format("({0}) & {{LF:LOOKIN=\"{1}\"}}", searchObj.Command, folderInfo.Path);
      }
      // The search is started before the object is returned; callers read its results from the
      // returned Search.
      searchObj.BeginRun(true);
      return searchObj;
    }

    /// <summary>
    /// The search button submits the form itself, as .NET's ImageButton does: Mono's posts back through
    /// __doPostBack, which names the button as the event target, and Search.aspx runs the masthead search only
    /// for a submit that names none.
    /// </summary>
    private class SubmitImageButton : ImageButton
    {
      protected override PostBackOptions GetPostBackOptions()
      {
        PostBackOptions options = base.GetPostBackOptions();
        // Keeps the base options but clears ClientSubmit, so the button submits the form through
        // its own input.
        options.ClientSubmit = false;
        return options;
      }
    }
  }
}
