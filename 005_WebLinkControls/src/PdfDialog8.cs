/*
 * Builds a print/export dialog for a document, starts PDF generation in the background, and polls
 * until the file is ready. PdfDialog8 assembles the dialog's controls in a fixed order on each
 * load: a PDF link, a watermark chooser, an optional audit-reason section, a page-range box and
 * buttons. It then emits client script that passes control IDs, URLs, rights and localized strings
 * to a client-side PdfDialog8 class. PDFInitiator resolves the watermark text, queues a
 * PdfCreatorThread on a shared static pool and answers with an XML key element holding a new GUID.
 * PDFRedirector looks a creator thread up by its Key and writes script that reloads every three
 * seconds until the thread finishes, then redirects to the PDF or shows the error.
 */
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Audit;
using System;
using System.ComponentModel;
using System.IO;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Util;
using WLConfigUtility;
using WebLinkCommon;

namespace WebLinkControls
{
  /// <summary>
  /// Summary description for PdfDialog.
  /// </summary>
  public class PdfDialog8 : DocumentDisplay
  {
    /// <summary>
    /// Static, so it is shared by every instance in the process; the first OnLoad to see it false
    /// sets it and attempts the one-time deletion of the PDF folder.
    /// </summary>
    internal static bool s_ClearedCache;
    internal static int s_MaximumSize;

    /// <summary>
    /// Filled by LoadStrings in OnLoad; the dialog text and the client string table built later in
    /// the request both depend on that call having run.
    /// </summary>
    private Internationalizer m_strings = new Internationalizer();
    /// <summary>
    /// Sent to the client constructor as its AutoLaunch argument; stays false unless the AutoLaunch
    /// property is set.
    /// </summary>
    private bool b_autoLaunch = false;

    // Float box display controls <BEGIN>
    private HtmlAnchor OpenLink;

    #region WEBCONTROL - Print Page2 float box (PdfDialog8.ascx)

    // <START BLOCK>
    private HtmlInputText PageRangeBox;
    /// <summary>
    /// The dialog controls below are created in CreateChildControls, but they are added to the tree
    /// only in OnLoad, by the Add* section methods.
    /// </summary>
    private Button DownloadButton;
    private Button CancelButton;
    private HtmlGenericControl Comment;
    private HtmlGenericControl WatermarkSpan;
    private HtmlGenericControl WatermarkLabel;
    /// <summary>
    /// Created only by AddAuditReasonDropDown, so it stays null when the audit section is skipped;
    /// GetJSConstructorArgs sends an empty ID in that case.
    /// </summary>
    private DropDownList ReasonList;
    private DropDownList WatermarkList;

    /// <summary>
    /// These three URLs get relative defaults in the constructor and are replaced with
    /// application-rooted paths in OnInit; m_ExportReasonURL stays null until then.
    /// </summary>
    private string m_TransitionalURL;
    private string m_GeneratorURL;
    private string m_ExportReasonURL;

    /// <summary>
    /// Starts false, so while DefaultWatermark is set the chooser stays hidden unless this is set
    /// to true.
    /// </summary>
    private bool b_allowSelectWatermark;
    private bool m_print = false;

    /// <summary>
    /// This right and the audit event below always describe the same mode; only the Print setter
    /// changes them, and it changes both together.
    /// </summary>
    private FeatureRights m_featureRight = FeatureRights.MayExport;
    private AuditEventType m_auditEvent = AuditEventType.DocumentPagesExport;

    // The clean-up of generated PDFs (PDFDeleterThread) is started by PDFToolbar's static constructor; this dialog
    // took that toolbar's place on the pages, so it starts it the same way.
    static PdfDialog8()
    {
      // RunClassConstructor runs a type initializer at most once, so calling it here does not
      // start a second deleter when PDFToolbar is also used.
      System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(PDFToolbar).TypeHandle);
    }

    public PdfDialog8()
    {
      m_TransitionalURL = "PDFTransition.aspx";
      m_GeneratorURL = "GeneratePDF.aspx";
      this.b_autoLaunch = false;
      // With view state off, DefaultWatermark, StartPage and EndPage, which are stored in
      // ViewState, are not saved between requests and have to be set again on each one.
      this.EnableViewState = false;
      this.RegisterJavascriptInclude = true;
    }

    #region PROPERTIES

    public bool RegisterJavascriptInclude { get; set; }

    /// <summary>
    /// Reads and writes a static field on PDFDeleterThread, so setting it on any instance changes
    /// the cache time for the whole process.
    /// </summary>
    [DefaultValue(10)]
    public int PDFCacheTime { get { return PDFDeleterThread.s_PDFCacheTime; } set { PDFDeleterThread.s_PDFCacheTime = value; } }

    /// <summary>
    /// gets or sets the autolaunch
    /// </summary>
    [DefaultValue(true)]
    public bool AutoLaunch { get { return this.b_autoLaunch; } set { this.b_autoLaunch = value; } }

    /// <summary>
    /// Null means no preferred watermark; PopulateWatermarkInfo overwrites it with the text that is
    /// actually chosen, or with an empty string when the server has none.
    /// </summary>
    [DefaultValue(null)]
    public string DefaultWatermark
    {
      get
      {
        return (string)this.ViewState["DefaultWatermark"];
      }
      set
      {
        this.ViewState["DefaultWatermark"] = value;
      }
    }

    [DefaultValue(true)]
    public bool AllowSelectWatermark { get { return this.b_allowSelectWatermark; } set { this.b_allowSelectWatermark = value; } }

    public static int GetMaximumSize()
    {
      return s_MaximumSize;
    }

    [DefaultValue(1)]
    public int StartPage
    {
      // Returns 1 when nothing has been stored this request.
      get { return Util.ViewState.GetValue<int>(this.ViewState, "StartPage", 1); }
      set
      {
        // EnsureChildControls guarantees PageRangeBox exists before the text is written; for
        // example StartPage = 3 with EndPage = 10 yields "3 - 10".
        this.EnsureChildControls();
        Util.ViewState.SetValue(this.ViewState, "StartPage", value);
        this.PageRangeBox.Value = value + " - " + EndPage;
      }
    }

    public int EndPage
    {
      get { return Util.ViewState.GetValue<int>(this.ViewState, "EndPage", 1); }
      set
      {
        this.EnsureChildControls();
        Util.ViewState.SetValue(this.ViewState, "EndPage", value);
        // Rebuilds the whole range text from both stored values, so setting either bound keeps the
        // box consistent.
        this.PageRangeBox.Value = StartPage + " - " + EndPage;
      }
    }

    /// <summary>
    /// If Print = true, the dialog is customized to be a print dialog
    /// </summary>
    [DefaultValue(false)]
    public bool Print
    {
      get { return this.m_print; }
      set
      {
        // Switching mode swaps both the required feature right and the audited event, which
        // changes the rights check, the reason list and the reason-page URL sent to the client.
        this.m_print = value;
        if (this.m_print)
        {
          m_featureRight = FeatureRights.MayPrint;
          m_auditEvent = AuditEventType.DocumentPagesPrint;
        }
        else
        {
          m_featureRight = FeatureRights.MayExport;
          m_auditEvent = AuditEventType.DocumentPagesExport;
        }
      }
    }

    /// <summary>
    /// gets or sets the URL to direct users to if an audit reason is required
    /// </summary>
    [DefaultValue("ExportReason.aspx")]
    public string ExportReasonURL { get { return m_ExportReasonURL; } set { m_ExportReasonURL = value; } }

    /// <summary>
    /// gets or sets the transitional URL.
    /// </summary>
    [DefaultValue("PDFTransition.aspx")]
    public string TransitionalURL { get { return m_TransitionalURL; } set { m_TransitionalURL = value; } }

    /// <summary>
    /// gets or sets the generator url.
    /// </summary>
    [DefaultValue("GeneratePDF.aspx")]
    public string GeneratorURL { get { return m_GeneratorURL; } set { m_GeneratorURL = value; } }
    #endregion






    protected override void OnInit(EventArgs e)
    {
      base.OnInit(e);
      // "~/" resolves against the application root; with the application at /WebLink this gives
      // "/WebLink/PDFTransition.aspx", overriding any value set through the properties.
      this.m_TransitionalURL = this.Page.ResolveUrl("~/PDFTransition.aspx");
      this.m_GeneratorURL = this.Page.ResolveUrl("~/GeneratePDF.aspx");
      this.m_ExportReasonURL = this.Page.ResolveUrl("~/ExportReason.aspx");

      // Creates the child controls now so that they exist before OnLoad and the property setters
      // use them.
      EnsureChildControls();
    }

    /// <summary>
    /// creates child controls
    /// </summary>
    protected override void CreateChildControls()
    {
      base.CreateChildControls();

      // The controls are only configured here; OnLoad decides which ones are added and in what
      // order.
      this.PageRangeBox = new HtmlInputText();
      this.PageRangeBox.ID = "PageRangeBox";
      this.PageRangeBox.Attributes["style"] = "margin: 5px 0 10px 0";

      this.DownloadButton = new Button();
      this.DownloadButton.Attributes["role"] = "button";
      this.DownloadButton.Attributes["class"] = "btn";
      this.DownloadButton.ID = "download";

      this.CancelButton = new Button();
      this.CancelButton.Attributes["role"] = "button";
      this.CancelButton.Attributes["class"] = "btn btn-neutral";
      this.CancelButton.ID = "cancel";

      this.WatermarkSpan = new HtmlGenericControl("span");
      this.WatermarkSpan.Attributes["class"] = "PopupDialogLabel";
      this.WatermarkSpan.Style["display"] = "block";

      this.WatermarkLabel = new HtmlGenericControl("label");
      this.WatermarkList = new DropDownList();

      this.WatermarkSpan.Controls.Add(this.WatermarkLabel);
      this.WatermarkSpan.Controls.Add(this.WatermarkList);

      this.Comment = new HtmlGenericControl("textarea");
      this.Comment.ID = "Comment";
      this.Comment.Attributes["rows"] = "4";
      this.Comment.Style["width"] = "100%";
    }

    protected override void OnLoad(EventArgs e)
    {
      base.OnLoad(e);

      m_strings.LoadStrings();
      this.DownloadButton.Text = m_strings.GetString("STR_DOWNLOAD_PRINT");
      this.CancelButton.Text = m_strings.GetString("STR_CANCEL");

      this.WatermarkLabel.InnerText = m_strings.GetString("STR_WATERMARK") + ": ";

      // Happens once per process: the PDF folder under the current page's path is deleted
      // recursively, and any exception, such as a missing folder, is ignored.
      if (!s_ClearedCache)
      {
        s_ClearedCache = true;
        try
        {
          Directory.Delete(Page.MapPath("PDF"), true);
        }
        catch
        {
        }
      }

      // The toolbar link that opens the dialog; its href does nothing, so any click behavior comes
      // from the client script, which finds it by ClientID.
      this.OpenLink = new HtmlAnchor();
      this.OpenLink.HRef = "javascript: void(0);";
      this.OpenLink.Attributes["class"] = "DocumentRightPanelToolbarLink";
      this.OpenLink.ID = "PdfDownloadLink";
      this.OpenLink.Title = m_strings.GetString("STR_DOWNLOAD_PDF");
      HtmlGenericControl printLink = new HtmlGenericControl("div");
      printLink.Attributes["class"] = "DocumentRightPanelToolbarIcon PrintIcon";
      printLink.Attributes["title"] = m_strings.GetString("STR_DOWNLOAD_PDF");
      HtmlGenericControl linkText = new HtmlGenericControl("span");
      linkText.InnerText = " PDF";
      this.OpenLink.Controls.Add(printLink);
      this.OpenLink.Controls.Add(linkText);

      try
      {
        // A document with no image pages gets a "Disabled" class and an empty onclick; when
        // statistics cannot be read the link stays enabled.
        if (m_DocMgr.DocumentInfo.GetStatistics().ImagePageCount == 0)
        {
          this.OpenLink.Attributes["class"] += " Disabled";
          this.OpenLink.Attributes["onclick"] = "";
        }
      }
      catch (Exception) { } // No documentInfo yet

      this.Controls.Add(this.OpenLink);

      // The order of these calls is the HTML order; AddDialogStart leaves two divs open,
      // AddDialogButtons closes one, and AddDialogEnd closes the other, so the calls must stay
      // paired.
      AddDialogStart();
      AddWatermarksSection();
      AddAuditReasonSection();
      AddPagePickerSection();
      AddDialogButtons();
      AddDialogEnd();

      // The overlay div is written after the dialog.
      this.Controls.Add(new LiteralControl(@"<DIV id=""fog"" class=""Fog""></DIV>"));

      // Associate the labels
      this.WatermarkLabel.Attributes["for"] = this.WatermarkList.ClientID;

      // The default range is filled only on a first request and only when the box is still empty,
      // for example "1 - 12" for a twelve-page document.
      if (!this.Page.IsPostBack)
      {
        try
        {
          this.EnsureChildControls();

          if (this.PageRangeBox.Value == "")
          {
            this.PageRangeBox.Value = "1 - " + m_DocMgr.DocumentInfo.PageCount;
          }
        }
        catch (ObnevioRepositoryException error)
        {
          // A disconnected repository error also raises OnDisconnected; both catch blocks then
          // show the message in an alert and log it, so the page still renders.
          if (LFError.IsDisconnected(error))
            this.OnDisconnected(new EventArgs());

          this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + error.Message.JSEscape() + "');</script>"));
          Logger.WriteLogEntry(error, WLLogLevel.ERROR);
        }
        catch (Exception error)
        {
          this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + error.Message.JSEscape() + "');</script>"));
          Logger.WriteLogEntry(error, WLLogLevel.ERROR);
        }
      }

      // Runs on every load, including postbacks, and always ends by passing the chosen text to the
      // document manager.
      PopulateWatermarkInfo();
    }

    private void AddDialogEnd()
    {
      this.Controls.Add(new LiteralControl("</div>"));
    }

    private void AddDialogStart()
    {
      // The Replace turns every single quote into a double quote, including any inside the
      // localized title string.
      this.Controls.Add(new LiteralControl(@"<div id='PrintDialog' class='PopupDialogBorder PrintDialog'>
<div class='PopupDialogTitle'>
<span >" + m_strings.GetString("STR_PRINT") + @"</span>
</div>
<div class='PopupDialog'>".Replace('\'', '"')));
    }

    private void AddWatermarksSection()
    {
      this.Controls.Add(this.WatermarkSpan);
    }

    private void AddAuditReasonSection()
    {
      // HasAuditReasonSet repeats the reason-count test already inside NeedsAuditReasonSelection,
      // so the section appears only when auditing requires a reason and reasons exist.
      if (NeedsAuditReasonSelection() && HasAuditReasonSet())
      {
        HtmlGenericControl selectAReasonLabel = new HtmlGenericControl("label");
        selectAReasonLabel.Attributes["class"] = "PopupDialogLabel";
        selectAReasonLabel.InnerText = m_strings.GetString("STR_SELECT_A_REASON");
        this.Controls.Add(selectAReasonLabel);

        AddAuditReasonDropDown();
        // The label's "for" is set after the dropdown has been added to the tree, so it uses the
        // dropdown's ClientID within this control.
        selectAReasonLabel.Attributes["for"] = this.ReasonList.ClientID;

        // This is really a single line of text, but using a textarea because wanted to preserve the multi-line format 
        // used in the ExportReason.aspx under Required Audit Reason version
        System.Text.StringBuilder commentText = new System.Text.StringBuilder();
        commentText.AppendLine("<br/>");
        HtmlGenericControl commentLabel = new HtmlGenericControl("label");
        commentLabel.Attributes["class"] = "PopupDialogLabel";
        commentLabel.InnerText = m_strings.GetString("STR_COMMENT");
        this.Controls.Add(commentLabel);
        this.Controls.Add(Comment);

        commentLabel.Attributes["for"] = Comment.ClientID;
      }
    }

    private bool NeedsAuditReasonSelection()
    {
      // True only when the server has one of the three audit-trail features, the user holds the
      // current mode's right, successful user-bound events are audited, and at least one reason
      // exists for the current event.
      Session session = m_Connection.Session;
      Server server = session.Repository.GetServer();
      Boolean auditTrailFeatureOn = server.Features.Contains("Starter Audit Trail") || server.Features.Contains("Audit Trail") ||
        server.Features.Contains("Advanced Audit Trail");
      bool isAuditingCorrectSetting = auditTrailFeatureOn && session.HasAllFeatureRights(m_featureRight) &&
        session.SuccessAuditMask.HasFlag(AuditClasses.UserBoundEvent);
      bool hasAuditReason = m_Connection.GetAuditReasons(m_auditEvent).Count > 0;

      return isAuditingCorrectSetting && hasAuditReason;
    }

    private bool HasAuditReasonSet()
    {
      return m_Connection.GetAuditReasons(m_auditEvent).Count > 0;
    }

    private void AddAuditReasonDropDown()
    {
      this.ReasonList = new DropDownList();
      // Each item shows the reason text and carries the reason Id as its value, so the client
      // submits the Id rather than the text.
      foreach (AuditReason reason in m_Connection.GetAuditReasons(m_auditEvent))
      {
        ReasonList.Items.Add(new ListItem(reason.ReasonText, reason.Id.ToString()));
      }

      this.Controls.Add(ReasonList);
    }

    private void AddPagePickerSection()
    {
      // Adds the prompt label, the range box, an example line and the print instructions, in that
      // order.
      HtmlGenericControl pleaseSelectThePagesToPrintExport = new HtmlGenericControl("label"); // this is the section for Please select the pages to print/export
      pleaseSelectThePagesToPrintExport.Attributes["class"] = "PopupDialogLabel";
      pleaseSelectThePagesToPrintExport.InnerText = this.m_strings.GetString("STR_PDF_PROMPT");
      this.Controls.Add(pleaseSelectThePagesToPrintExport);

      this.Controls.Add(new LiteralControl(" "));
      this.Controls.Add(this.PageRangeBox);
      pleaseSelectThePagesToPrintExport.Attributes["for"] = this.PageRangeBox.ClientID;

      this.Controls.Add(new LiteralControl("<br /><span>" + this.m_strings.GetString("STR_PAGE_RANGE_EXAMPLE") + "</span><br />"));
      this.Controls.Add(new LiteralControl("<p></p>" + this.m_strings.GetString("STR_PRINT_INSTRUCTIONS"))); // print info is very similar to per print rules
    }

    private void AddDialogButtons()
    {
      // Closes the ButtonDiv and the PopupDialog div opened by AddDialogStart; the outer
      // PrintDialog div is closed by AddDialogEnd.
      this.Controls.Add(new LiteralControl(@"<div class=""ButtonDiv"">"));
      this.Controls.Add(this.DownloadButton);
      this.Controls.Add(this.CancelButton);
      this.Controls.Add(new LiteralControl("</div></div>"));
    }

    private void PopulateWatermarkInfo()
    {
      Server server = this.m_Connection.Session.Repository.GetServer();
      bool isWatermarkEnabled = server.Features.Contains("Watermark");
      // Without the Watermark feature the chooser is hidden, but any DefaultWatermark still passes
      // through to WatermarkText at the end.
      if (!isWatermarkEnabled)
      {
        this.WatermarkSpan.Visible = false;
      }

      // A fixed default that users may not change hides the chooser and is used as given.
      if (DefaultWatermark != null && !AllowSelectWatermark)
      {
        this.WatermarkSpan.Visible = false;
      }
      else if (WatermarkList.Items.Count == 0 && isWatermarkEnabled)
      {
        string vWatermark = DefaultWatermark;
        WatermarkCollection watermarks = this.Connection.Session.GetWatermarks();
        int count = watermarks.Count;
        if (count == 0)
        {
          this.WatermarkSpan.Visible = false;
          this.DefaultWatermark = "";
        }
        else if ((count == 1 && vWatermark == null) || vWatermark == watermarks[0])
        {
          this.WatermarkSpan.Visible = false;
          this.DefaultWatermark = watermarks[0];
        }
        else
        {
          // Null default selects the first entry; otherwise the first matching entry is selected.
          // For watermarks ["A","B"] with default "B", index 1 is selected.
          int defaultWatermarkIndex = -1;
          if (vWatermark == null)
            defaultWatermarkIndex = 0;
          for (int i = 0; i < count; ++i)
          {
            string watermarkText = watermarks[i];
            if (defaultWatermarkIndex < 0 && watermarkText == vWatermark)
              defaultWatermarkIndex = i;
            this.WatermarkList.Items.Add(watermarkText);
          }
          // A default not in the server list is placed at the top. For ["A","B"] with default "C",
          // the list becomes ["C","A","B"] and WatermarkIndexOffset is set to 1.
          if (defaultWatermarkIndex < 0)
          {
            this.WatermarkList.Items.Insert(0, vWatermark);
            defaultWatermarkIndex = 0;
            this.m_DocMgr.WatermarkIndexOffset = 1;
          }
          // The default entry is selected, and DefaultWatermark is updated to its text.
          this.WatermarkList.SelectedIndex = defaultWatermarkIndex;
          this.DefaultWatermark = this.WatermarkList.SelectedValue;
          this.WatermarkSpan.Visible = true;
        }
      }
      // Passes the final text, which may be null or empty, to the document manager.
      this.m_DocMgr.WatermarkText = this.DefaultWatermark;
    }
    #endregion

    #region WEBCONTROL - Print Page2 float box (PdfDialog8.js)

    private string Javascript
    {
      get
      {
        // Runs on document ready: it constructs the client object, stores it in the global
        // PdfDialog8 name, then calls initialize and setLocalizedStrings in that order.
        return @"
// Run the image display init function
$(document).ready( function() {
    var pdfDialog8 = new PdfDialog8(" + GetJSConstructorArgs() + @");
    PdfDialog8 = pdfDialog8; // Create reference in top level scope for debug purposes only
    PdfDialog8.initialize(" + GetJSInitializeArgs() + @");
    PdfDialog8.setLocalizedStrings(" + GetLocalizedStringObj() + @");
});
";
      }
    }

    /// <summary>
    /// Each value is JSON-serialized so it becomes a quoted, escaped literal; the order of these
    /// values must match the client constructor's parameters.
    /// </summary>
    private string GetJSConstructorArgs()
    {
      System.Web.Script.Serialization.JavaScriptSerializer serializer = new System.Web.Script.Serialization.JavaScriptSerializer();
      System.Collections.Generic.List<string> args = new System.Collections.Generic.List<string>();

      args.Add(serializer.Serialize(m_DocMgr.DocumentInfo.Id));
      args.Add(serializer.Serialize(this.GeneratorURL));
      args.Add(serializer.Serialize(this.TransitionalURL));
      // In print mode Print=true is added with the correct separator: "/WebLink/ExportReason.aspx"
      // becomes "...ExportReason.aspx?Print=true", and a URL that already contains "?" gets
      // "&Print=true".
      args.Add(serializer.Serialize(this.ExportReasonURL + (this.Print ? (this.ExportReasonURL.IndexOf("?") < 0 ? "?" : "&") + "Print=true" : "")));
      args.Add(serializer.Serialize(this.OpenLink.ClientID));
      args.Add(serializer.Serialize(this.PageRangeBox.ClientID));
      args.Add(serializer.Serialize(this.DownloadButton.ClientID));
      args.Add(serializer.Serialize(this.CancelButton.ClientID));
      args.Add(serializer.Serialize(this.WatermarkList.ClientID));
      args.Add(serializer.Serialize("PrintDialog"));
      args.Add(serializer.Serialize(ReasonList == null ? "" : ReasonList.ClientID));
      args.Add(serializer.Serialize(this.Comment.ClientID));
      args.Add(serializer.Serialize(this.m_Connection.Session.HasAllFeatureRights(m_featureRight)));
      args.Add(serializer.Serialize(this.AutoLaunch));
      args.Add(serializer.Serialize(Util.MobileBrowsersUtil.IsMobileBrowser(this.Page.Request)));
      return string.Join(",", args.ToArray());
    }

    private string GetJSInitializeArgs()
    {
      System.Web.Script.Serialization.JavaScriptSerializer serializer = new System.Web.Script.Serialization.JavaScriptSerializer();
      System.Collections.Generic.List<string> args = new System.Collections.Generic.List<string>();

      args.Add(serializer.Serialize(WatermarkSpan.Visible));
      // A missing document is sent as 0.
      args.Add(serializer.Serialize(m_DocMgr.DocumentInfo != null ? m_DocMgr.DocumentInfo.Id : 0));
      args.Add(serializer.Serialize(NeedsAuditReasonSelection()));
      args.Add(serializer.Serialize(m_Connection.GetAuditReasons(m_auditEvent).Count));
      args.Add(serializer.Serialize(0xFFFF));
      return string.Join(",", args.ToArray());
    }

    /// <summary>
    /// The key STR_EXPORT_AUDIT_REASON_ERROR is always used, but in print mode it holds the print
    /// text, so the client reads a single key in both modes.
    /// </summary>
    private string GetLocalizedStringObj()
    {
      System.Web.Script.Serialization.JavaScriptSerializer serializer = new System.Web.Script.Serialization.JavaScriptSerializer();
      var obj = new System.Collections.Generic.Dictionary<string, object>();
      obj.Add("STR_CONFIRM_PAGE_TRUNC_1", this.m_strings.GetString("STR_CONFIRM_PAGE_TRUNC_1"));
      obj.Add("STR_CONFIRM_PAGE_TRUNC_2", this.m_strings.GetString("STR_CONFIRM_PAGE_TRUNC_2"));
      obj.Add("STR_PDF_GENERATION_ERROR", this.m_strings.GetString("STR_PDF_GENERATION_ERROR"));
      obj.Add("STR_PDF_CONNECTION_ERROR", this.m_strings.GetString("STR_PDF_CONNECTION_ERROR"));
      obj.Add("STR_EXPORT_AUDIT_REASON_ERROR", this.m_strings.GetString(this.Print ? "STR_PRINT_AUDIT_REASON_ERROR" : "STR_EXPORT_AUDIT_REASON_ERROR"));
      obj.Add("STR_EXPORT_AUDIT_REASON_XHR_ERROR", this.m_strings.GetString("STR_EXPORT_AUDIT_REASON_XHR_ERROR"));
      obj.Add("STR_PDF_PAGE_RANGE_ERROR", this.m_strings.GetString("STR_PDF_PAGE_RANGE_ERROR"));
      obj.Add("STR_PDF_POPUP_BLOCKED", this.m_strings.GetString("STR_PDF_POPUP_BLOCKED"));
      return serializer.Serialize(obj);
    }

    protected override void Render(HtmlTextWriter writer)
    {
      // Skips the base class's own Render, so only the children are written, with no wrapper tag
      // around them.
      RenderContents(writer);
    }

    protected override void OnPreRender(EventArgs e)
    {
      base.OnPreRender(e);
      // The block only registers a ready handler, so the client class loaded by the include below
      // only has to exist once the document is ready.
      Page.ClientScript.RegisterClientScriptBlock(typeof(PdfDialog8), "PdfDialog8Setup", Javascript, true);
      // The client class that the block constructs.
      Page.ClientScript.RegisterClientScriptInclude("PdfDialog8", Page.ClientScript.GetWebResourceUrl(typeof(PdfDialog8), "WebLinkControls.javascript.resources.PdfDialog8.res.js"));
      // Removes the inherited DisplayDiv so that it is not rendered with the dialog.
      Controls.Remove(DisplayDiv);
    }

    #endregion
  }

  /// <summary>
  /// Summary description for PDFInitiator.
  /// </summary>
  [ToolboxData("<{0}:PDFInitiator runat=server></{0}:PDFInitiator>")]
  public sealed class PDFInitiator : System.Web.UI.WebControls.WebControl
  {
    /// <summary>
    /// Shared by every PDFInitiator instance; generation work is queued here instead of running on
    /// the request thread.
    /// </summary>
    private static WLThreadPool threadPool = new WLThreadPool("PDFThreadPool", 4, 12, true);

    /// <summary>
    /// Process-wide counter, advanced once for each generation that Initiate queues.
    /// </summary>
    private static int s_SubfolderID = 0;

    protected override void OnLoad(EventArgs e)
    {
      base.OnLoad(e);
      // The reply is XML; on success Initiate adds a single key element.
      this.Page.Response.ContentType = "text/xml";
    }

    /// <summary>
    /// removes invalid characters from the inFileName parameter, replacing some of them with '_'.
    /// </summary>
    /// <param name="inFileName">string that represents a file name to sanatize.</param>
    /// <returns>returns the sanitized inFileName string.</returns>
    private string SanitizeFileName(string inFileName)
    {
      //following code removes '\\', '/', ':', '*', '?', '\"', '<', '>', '|' and '\'', and replaces '&', '#', '%' and '+' with '_'
      string sanitizedPath = inFileName.Replace("\\", "").Replace("/", "").Replace(":", "").Replace("*", "").Replace("?", "").Replace("\"", "").Replace("<", "").Replace(">", "").Replace("|", "").Replace("'", "").Replace("&", "_").Replace("#", "_").Replace("%", "_").Replace("+", "_");

      // Cutting happens after the replacements; for example "R&D: Plan/Q3?" becomes "R_D PlanQ3",
      // then is trimmed to 75 characters if it is longer.
      if (sanitizedPath.Length > 75)//only grab the first 75 chars.
      {
        sanitizedPath = sanitizedPath.Substring(0, 75);
      }

      return sanitizedPath;
    }

    /// <summary>
    /// initiates the pdf generation.
    /// </summary>
    /// <param name="docId">document id.</param>
    /// <param name="pageRange">page range of the pdf.</param>
    public void Initiate(string docId, string pageRange, string WatermarkIndex)
    {
      try
      {
        // verify connection
        WLConnection connection = WLConnectionManager.GetConnectionHelper(Page.Session, Page.Request, true);
        // A lost session becomes an exception that the general catch below shows as an alert.
        if (null == connection.Session)
          throw new Exception("Session lost.");

        // A non-numeric docId throws here and ends up as an alert from the general catch.
        int entryId = int.Parse(docId);
        DocumentPageCache pageCache = connection.PageCache.GetPages(connection, entryId, OpenOption.UseCached);
        string watermarkText = "";

        if (WatermarkIndex != null)
        {
          int index = -1;
          // A missing, non-numeric or negative index leaves the text empty, which selects the
          // configured fallback below.
          if (int.TryParse(WatermarkIndex, out index) && index >= 0)
          {
            WatermarkCollection watermarks = connection.Session.GetWatermarks();
            watermarkText = watermarks[index];
          }
        }

        // Falls back to the watermark text configured for the current virtual directory.
        if (string.IsNullOrEmpty(watermarkText))
        {
          WLVirtualDirectory virtualDirectory;
          var accountId = WLConnectionManager.GetAccountId(connection.Name);
          var config = WLConfigHelper.GetConfiguration(accountId);
          config.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out virtualDirectory);

          watermarkText = virtualDirectory.WatermarkText;
        }

        // With no page cache nothing is queued and no key is written, so the response contains no
        // key element.
        if (pageCache != null)
        {
          string fullZipPath = (++s_SubfolderID).ToString();
          EntryInfo docEntry = connection.OpenEntries.GetEntry(pageCache.GetDocID(), OpenOption.UseCached, ShortcutOption.FollowShortcut);
          string name = SanitizeFileName(docEntry.Name);

          //Sometimes a filename is not allowed to end with a period.
          if (name.EndsWith("."))
          {
            // TrimEnd removes every trailing period, so "Report..." becomes "Report".
            name = name.TrimEnd('.');
          }

          Server server = connection.Session.Repository.GetServer();
          string serverVersion = server.Version;
          // These defaults (annotations on, redactions hidden) stay in effect if reading the user
          // settings throws.
          bool exportAnnotations = true;
          bool showRedactions = false;
          try
          {
            exportAnnotations = GlobalUserSettings.GetExportAnnotations(this.Page.Request);
            showRedactions = GlobalUserSettings.GetExportShowRedactions(this.Page.Request);
          }
          catch
          {
          }

          Guid guid = Guid.NewGuid();
          // For example "PDF/<guid>/Invoice.pdf"; PDF is the same folder name that PdfDialog8
          // clears once per process.
          string filePath = string.Format("PDF/{0}/{1}", guid.ToString(), name + ".pdf");//Added the guid as a folder to avoid race conditions

          // The Windows identity is captured here on the request thread, before the work moves to
          // the pool.
          PdfCreatorThread PCT = new PdfCreatorThread(connection, pageRange, filePath, System.Security.Principal.WindowsIdentity.GetCurrent(),
            serverVersion, exportAnnotations, showRedactions, watermarkText, guid);

          // Runs later on a pool thread, so exceptions from CreatePDF never reach the catch blocks
          // of this method.
          threadPool.QueueWork(delegate
          {
            PCT.CreatePDF((DocumentInfo)docEntry);
          });

          // The GUID written here is the same one handed to the creator thread.
          this.Controls.Add(new LiteralControl("<key>" + guid.ToString() + "</key>"));
        }
      }
      catch (System.UnauthorizedAccessException error)
      {
        // Caught before the general handler so that access failures show the localized "not
        // configured" message instead of the raw exception text.
        Internationalizer intl = new Internationalizer();
        intl.LoadStrings();
        this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + intl.GetString("STR_PDF_NOT_CONFIGURED").JSEscape() + "\");</script>"));
        Logger.WriteLogEntry(error, WLLogLevel.ERROR);
      }
      catch (Exception error)
      {
        this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + error.Message.JSEscape() + "\");</script>"));
        Logger.WriteLogEntry(error, WLLogLevel.ERROR);
      }
    }
  }

  /// <summary>
  /// Summary description for PDFRedirector.
  /// </summary>
  [ToolboxData("<{0}:PDFRedirector runat=server></{0}:PDFRedirector>")]
  public class PDFRedirector : System.Web.UI.WebControls.WebControl
  {
    private string m_Key;
    private Internationalizer m_strings = new Internationalizer();

    public string Key
    {
      get { return m_Key; }
      set { m_Key = value; }
    }

    /// <summary>
    /// Each poll of the page looks up the thread and writes exactly one script: close, error,
    /// redirect or reload.
    /// </summary>
    protected override void OnLoad(EventArgs e)
    {
      base.OnLoad(e);
      WLConnection connection = WLConnectionManager.GetConnectionHelper(Page.Session, Page.Request, true);

      m_strings.LoadStrings();
      // Expires = 0 tells the browser not to cache the response, so each three-second reload
      // fetches the current state.
      this.Page.Response.Expires = 0;

      PdfCreatorThread thread = connection.GetPdfCreatorThread(Key);

      // close=true marks the thread so that the session is abandoned once a successful download
      // redirect is written.
      if (Page.Request["close"] == "true" && thread != null)
      {
        thread.TerminateAfterDownload = true;
      }

      LiteralControl script = new LiteralControl();
      script.Text = "<script language=\"javascript\">\n";

      if (thread == null)
      {
        // An unknown key, or a thread that no longer exists, shows the generic error and closes
        // the window.
        script.Text += "alert(\"" + m_strings.GetString("STR_PDF_ERROR").JSEscape() + "\");\nwindow.close();\n";
      }
      else if (thread.Finished)
      {
        if (thread.ErrorMessage != null)
        {
          // this will occur when user doesn't have web link admin AND generation for pdfs has failed, so we know that web link admin configured - org settings missing
          if (thread.ErrorMessage.Length == 0)
          {
            // An empty error message is replaced with the localized "not configured" message
            // before it is shown; the window closes 1.5 seconds after the alert.
            thread.ErrorMessage = m_strings.GetString("STR_PDF_NOT_CONFIGURED");
          }
          script.Text += "alert(\"" + thread.ErrorMessage.JSEscape() + "\");setTimeout(function() { window.close(); }, 1500); \n";
        }
        else
        {
          // location.replace keeps the polling page out of browser history.
          script.Text += "location.replace(\"" + thread.UrlToPDF + "\");\n";
          if (thread.TerminateAfterDownload)
          {
            // Abandon ends the session at the end of this request, after the redirect script has
            // been written.
            Page.Session.Abandon();
          }
        }
      }
      else
      {
        // Not finished yet: reload in three seconds and check again.
        script.Text += @"setTimeout(function() { window.location.reload(); }, 3000);" + "\n";
      }

      script.Text += "</script>\n";

      this.Controls.Add(script);
    }
  }

  /// <summary>
  /// Summary description for PDFToolbarDesigner.
  /// </summary>
  public sealed class PDFToolbarDesigner : System.Web.UI.Design.ControlDesigner
  {
    public WLConnection Connection;

    public override string GetDesignTimeHtml()
    {
      // The cast requires the designed component to be a PDFToolbar; the preview shows its
      // StartPage and EndPage values.
      PDFToolbar viewer = (PDFToolbar)this.Component;

      string output = "<span class=PDFLabel1>Pages</span><input type=text size=1 class=PDFStartPageBox value=" + viewer.StartPage + " /><span class=PDFLabel2>to</span><input type=text size=1 class=PDFEndPageBox value=" + viewer.EndPage + " /><span class=PDFLabel3></span><a class=PDFDownloadLink style=\"padding-left:0px;top:0px\" href=set><img border=0 src=images/iTBViewPDF.gif></a>";

      return output;
    }

    /// <summary>
    /// The design-time preview has a fixed size and cannot be resized.
    /// </summary>
    public override bool AllowResize
    {
      get { return false; }
    }
  }
}
