/*
 * Renders a "Download PDF" toolbar link that opens a hidden page-range and watermark dialog, and
 * builds the client script behind its download button. The control creates its child controls
 * early, and OnLoad adds them to the tree, fills the page range on the first request, fills the
 * watermark list and then builds the click script. The button script asks the generator page for a
 * PDF key through a synchronous request. It then hands that key to the transition page, either
 * through ExportReason, in the current window or in a new window. Cache settings and the size
 * limit are static, so every instance in the application shares them.
 */
using System;
using System.IO;
using System.Text;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Resources;
using System.Web.Routing;
using System.Security.Principal;
using System.ComponentModel;
using System.Web.SessionState;
using System.Security;
using System.Security.Cryptography;
using System.Drawing;
using System.Web;
using System.Data;

using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Audit;
using Obnevio.DocumentServices;

using WebLinkCommon;
using Util;
using WLConfigUtility;

namespace WebLinkControls
{
    public class PdfDialog : global::WebLinkControls.DocumentDisplay
    {
        /// <summary>
        /// Static for the whole application domain, so only the first OnLoad after startup clears
        /// the PDF folder.
        /// </summary>
        internal static bool s_ClearedCache = false;
        /// <summary>
        /// Shared by all instances, so setting MaximumSize on one control changes the value
        /// GetMaximumSize returns everywhere.
        /// </summary>
        internal static int s_MaximumSize = 15000;

        public PdfDialog()
        {
            m_strings = new Internationalizer();
            m_TransitionalURL = "PDFTransition.aspx";
            m_GeneratorURL = "GeneratePDF.aspx";
            // DefaultValue attributes only inform designers; the real starting values are false
            // here for AutoLaunch and the field default false for AllowSelectWatermark.
            b_autoLaunch = false;
            // With view state off, DefaultWatermark (kept in ViewState) lasts only for the current
            // request and must be set again on each one.
            this.EnableViewState = false;
        }

        [DefaultValue(10)]
        public int PDFCacheTime
        {
            get
            {
                // Forwards to a static on PDFDeleterThread, so the cache time is global, not per
                // control.
                return PDFDeleterThread.s_PDFCacheTime;
            }
            set
            {
                PDFDeleterThread.s_PDFCacheTime = value;
            }
        }

        [DefaultValue(true)]
        public bool AutoLaunch
        {
            get
            {
                return b_autoLaunch;
            }
            set
            {
                b_autoLaunch = value;
            }
        }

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
        public bool AllowSelectWatermark
        {
            get
            {
                return b_allowSelectWatermark;
            }
            set
            {
                b_allowSelectWatermark = value;
            }
        }

        public static int GetMaximumSize()
        {
            return s_MaximumSize;
        }

        [DefaultValue(15000)]
        public int MaximumSize
        {
            get
            {
                return s_MaximumSize;
            }
            set
            {
                s_MaximumSize = value;
            }
        }

        [DefaultValue(1)]
        public int StartPage
        {
            get
            {
                // Makes sure the box exists even when the property is read before
                // CreateChildControls would normally run.
                this.EnsureChildControls();
                try
                {
                    // Empty or non-numeric text makes Convert.ToInt32 throw, and the getter then
                    // reports page 1.
                    return Convert.ToInt32(StartPageBox.Value);
                }
                catch
                {
                    return 1;
                }
            }
            set
            {
                this.EnsureChildControls();
                StartPageBox.Value = value.ToString();
            }
        }

        public int EndPage
        {
            get
            {
                this.EnsureChildControls();
                try
                {
                    return Convert.ToInt32(EndPageBox.Value);
                }
                catch
                {
                    // Falls back to 1, not to the page count, when the box is empty or not a
                    // number.
                    return 1;
                }
            }
            set
            {
                this.EnsureChildControls();
                EndPageBox.Value = value.ToString();
            }
        }

        [DefaultValue("ExportReason.aspx")]
        public string ExportReasonURL
        {
            get
            {
                return m_ExportReasonURL;
            }
            set
            {
                m_ExportReasonURL = value;
            }
        }

        [DefaultValue("PDFTransition.aspx")]
        public string TransitionalURL
        {
            get
            {
                return m_TransitionalURL;
            }
            set
            {
                m_TransitionalURL = value;
            }
        }

        [DefaultValue("GeneratePDF.aspx")]
        public string GeneratorURL
        {
            get
            {
                return m_GeneratorURL;
            }
            set
            {
                m_GeneratorURL = value;
            }
        }

        private Internationalizer m_strings;

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            // Runs after declarative properties are applied, so these app-root-relative paths take
            // the place of any URL set in markup.
            m_TransitionalURL = Page.ResolveUrl("~/PDFTransition.aspx");
            m_GeneratorURL = Page.ResolveUrl("~/GeneratePDF.aspx");
            m_ExportReasonURL = Page.ResolveUrl("~/ExportReason.aspx");
            // Creates the child controls during Init so the page-range properties can be used from
            // then on.
            this.EnsureChildControls();
        }

        private bool b_autoLaunch;
        private HtmlInputText StartPageBox;
        private HtmlInputText EndPageBox;
        private Button DownloadButton;
        private LiteralControl ClickHandler;
        private HtmlGenericControl WatermarkSpan;
        private HtmlGenericControl WatermarkLabel;
        private DropDownList WatermarkList;

        private string m_TransitionalURL;
        private string m_GeneratorURL;
        private string m_ExportReasonURL;
        private bool b_allowSelectWatermark;

        protected override void CreateChildControls()
        {
            // The controls are only created here; OnLoad adds them to Controls after the show link
            // and the dialog text, which fixes their render order.
            base.CreateChildControls();

            StartPageBox = new HtmlInputText();
            StartPageBox.ID = "StartPage";
            StartPageBox.Size = 3;
            StartPageBox.Style["width"] = "3em";

            EndPageBox = new HtmlInputText();
            EndPageBox.ID = "EndPage";
            EndPageBox.Size = 3;
            EndPageBox.Style["width"] = "3em";

            DownloadButton = new Button();
            DownloadButton.ID = "download";

            WatermarkSpan = new HtmlGenericControl("span");
            WatermarkSpan.Attributes["class"] = "WatermarkSpan";

            WatermarkLabel = new HtmlGenericControl("label");
            WatermarkList = new DropDownList();

            // The label and list sit inside the span, so hiding WatermarkSpan hides both and also
            // drives BuildClickHandler's choice about reading the selection.
            WatermarkSpan.Controls.Add(WatermarkLabel);
            WatermarkSpan.Controls.Add(WatermarkList);

            ClickHandler = new LiteralControl();
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // Strings must be loaded before any GetString call below.
            this.m_strings.LoadStrings();
            DownloadButton.Text = m_strings.GetString("STR_DOWNLOAD");
            WatermarkLabel.InnerText = m_strings.GetString("STR_WATERMARK") + ":";

            // Clear out the PDF cache every time we restart
            if (!s_ClearedCache)
            {
                s_ClearedCache = true;
                try
                {
                    // The path is relative to the current page, and the whole folder is deleted;
                    // any failure, such as a missing folder, is ignored.
                    Directory.Delete(Page.MapPath("PDF"), true);
                }
                catch { }
            }

            // Create a show button
            HtmlAnchor showButton = new HtmlAnchor();
            showButton.HRef = "javascript: void(0);";
            showButton.Attributes["class"] = "DocumentRightPanelToolbarLink TextButton";
            showButton.ID = "PdfDownloadLink";
            showButton.Attributes["onclick"] = "showPdfDialog();";
            showButton.Controls.Add(new LiteralControl(this.m_strings.GetString("STR_DOWNLOAD_PDF")));
            // A document with no image pages gets a black link whose onclick is emptied, so the
            // dialog cannot be opened.
            if (this.m_DocMgr.DocumentInfo.GetStatistics().ImagePageCount == 0)
            {
                showButton.Style.Add(HtmlTextWriterStyle.Color, "black");
                showButton.Attributes["onclick"] = "";
            }
            this.Controls.Add(showButton);

            // Show dialog
            this.Controls.Add(new LiteralControl(string.Format("<br/><div id=\"PdfDialog_popup\" style=\"display: none;\">{0} ", this.m_strings.GetString("STR_DOWNLOAD_PAGES_X_THROUGH_Y_1"))));
            this.Controls.Add(StartPageBox);
            this.Controls.Add(new LiteralControl(" " + this.m_strings.GetString("STR_DOWNLOAD_PAGES_X_THROUGH_Y_2") + " "));
            this.Controls.Add(EndPageBox);
            this.Controls.Add(DownloadButton);
            this.Controls.Add(WatermarkSpan);
            this.Controls.Add(new LiteralControl("</div>"));
            // Set after WatermarkList is in the control tree so its ClientID carries the
            // naming-container prefix.
            WatermarkLabel.Attributes["for"] = WatermarkList.ClientID;

            // Show/hide dialog
            string code = @"
var link = document.getElementById('" + showButton.ClientID + @"');
function showPdfDialog()
{
    var div = document.getElementById('PdfDialog_popup');
    div.style['display'] = '';
    link.onclick = hidePdfDialog;
    return false;
}
function hidePdfDialog()
{
    var div = document.getElementById('PdfDialog_popup');
    div.style['display'] = 'none';
    link.onclick = showPdfDialog;
    return false;
}
";
            this.Controls.Add(new LiteralControl("<script language=javascript>" + code + "</script>"));

            // Only the first request gets defaults, 1 through the document's page count; on
            // postback the posted box values stand.
            if (!Page.IsPostBack)
            {
                try
                {
                    this.EnsureChildControls();

                    if (StartPageBox.Value.Length == 0)
                        StartPage = 1;
                    if (EndPageBox.Value.Length == 0)
                        EndPage = this.m_DocMgr.DocumentInfo.PageCount;
                }
                catch (Obnevio.RepositoryAccess.ObnevioRepositoryException excpt)
                {
                    // A lost connection raises OnDisconnected, and the user still gets the alert
                    // and the error is still logged.
                    if (LFError.IsDisconnected(excpt))
                        OnDisconnected(new EventArgs());

                    this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + excpt.Message.JSEscape() + "');</script>"));
                    Logger.WriteLogEntry(excpt, WLLogLevel.ERROR);
                }
                catch (Exception excpt)
                {
                    this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + excpt.Message.JSEscape() + "');</script>"));
                    Logger.WriteLogEntry(excpt, WLLogLevel.ERROR);
                }
            }

            // assert that we're done messing with the page range
            // now we can create a click handler with the appropriate query string
            PopulateWatermarkInfo();
            BuildClickHandler();

            // Added last so its script follows the download button and the boxes in the markup and
            // can find them by id.
            this.Controls.Add(ClickHandler);
        }

        private void PopulateWatermarkInfo()
        {
            // A fixed default with selection turned off hides the picker, and that default becomes
            // the document's watermark text.
            if (DefaultWatermark != null && !AllowSelectWatermark)
            {
                //user selected a watermark but does not want to select a watermark
                WatermarkSpan.Visible = false;
            }
            else
            {
                // The list is only filled when empty, so DefaultWatermark keeps whatever value it
                // already had if items are present.
                if (WatermarkList.Items.Count == 0)
                {
                    /*
                     * Select all the watermarks that the user can choose from
                     * Do not do this again on a post back if the list already has all the watermarks
                     */
                    string strDefaultWatermark = DefaultWatermark;
                    WatermarkCollection wmark = Connection.Session.GetWatermarks();
                    int iWatermarkCount = wmark.Count;

                    // no watermarks
                    if (iWatermarkCount == 0)
                    {
                        WatermarkSpan.Visible = false;
                        // With no watermarks the text is set to empty, and the hidden span makes
                        // the click script send no Watermark parameter.
                        DefaultWatermark = "";
                    }
                    // one watermark
                    else if (iWatermarkCount == 1 && (strDefaultWatermark == null || strDefaultWatermark == wmark[0]))
                    {
                        WatermarkSpan.Visible = false;
                        DefaultWatermark = wmark[0];
                    }
                    // plain old normal 2+ watermarks
                    else
                    {
                        // find the index of the item that matches the default watermark
                        int defaultWatermarkIndex = -1;
                        // With no default, the first watermark is preselected and the loop below
                        // leaves the index at 0.
                        if (strDefaultWatermark == null)
                            defaultWatermarkIndex = 0;

                        for (int i = 0; i < iWatermarkCount; i++)
                        {
                            string tmpWatermark = wmark[i];

                            // Only the first match counts when names repeat.
                            if (defaultWatermarkIndex < 0 && tmpWatermark == strDefaultWatermark)
                                defaultWatermarkIndex = i;

                            WatermarkList.Items.Add(tmpWatermark);
                        }

                        // Example: watermarks A and B with default C give the list C, A, B and an
                        // offset of 1. The client then sends index minus 1, so C sends nothing, A
                        // sends 0 and B sends 1.
                        if (defaultWatermarkIndex < 0)
                        {
                            // the default watermark wasn't in the list, so we need to insert it at the top
                            WatermarkList.Items.Insert(0, strDefaultWatermark);
                            defaultWatermarkIndex = 0;
                            m_DocMgr.WatermarkIndexOffset = 1;
                        }

                        // The default entry is preselected, and DefaultWatermark takes its
                        // text.
                        WatermarkList.SelectedIndex = defaultWatermarkIndex;
                        DefaultWatermark = WatermarkList.SelectedValue;
                        WatermarkSpan.Visible = true;
                    }
                }
            }
            // Every path ends here, handing the final default text to the document manager.
            m_DocMgr.WatermarkText = DefaultWatermark;
        }

        private void BuildClickHandler()
        {
            // The script replaces the download button's onclick, so clicking it runs this code
            // instead of a plain postback.
            ClickHandler.Text = @"<script language=""javascript"">
                document.getElementById('" + DownloadButton.ClientID + @"').onclick = function() {
                        var watermark = -1; 
                        ";

            // When the span is hidden, watermark stays -1 and stays negative after the offset, so
            // no Watermark parameter is sent.
            if(WatermarkSpan.Visible)
                ClickHandler.Text += "watermark = document.getElementById('" + WatermarkList.ClientID + @"').selectedIndex;
                        ";

            // The key is the document id, or 0 without DocumentInfo. Page numbers are read from
            // the boxes at click time. The request is synchronous, the first script element in the
            // XML reply is evaluated, and the key element's text becomes pdfkey.
            ClickHandler.Text += @"var pdfurl = '" + this.GeneratorURL + @"?Key=" + (this.m_DocMgr.DocumentInfo != null ? this.m_DocMgr.DocumentInfo.Id : 0).ToString() + @"&StartPage='
                            + document.getElementById('" + StartPageBox.ClientID + @"').value
                            + '&EndPage=' + document.getElementById('" + EndPageBox.ClientID + @"').value;

                        watermark -= " + this.m_DocMgr.WatermarkIndexOffset.ToString() + @";
                        if (watermark >= 0)
                        {
                            pdfurl += '&Watermark=' + watermark;
                        }

                		var xmlobj;
                		if(window.XMLHttpRequest)
                			xmlobj = new XMLHttpRequest();
                		else
                			xmlobj = new ActiveXObject('Msxml2.XMLHTTP');

                		xmlobj.open('GET', pdfurl, false);
                		xmlobj.send('');
                		var xmldom = xmlobj.responseXML;

                		var xmlscripts = xmldom.getElementsByTagName('script');
                		if(xmlscripts.length > 0)
                		{
                			eval(xmlscripts.item(0).childNodes.item(0).nodeValue);
                		}

                		var pdfkey = xmldom.getElementsByTagName('key').item(0).childNodes.item(0).nodeValue;
";

            // When content access needs audit reasons, the key goes to ExportReason. This branch
            // closes the function and the script block itself and returns early, so the closing
            // tag below is not added twice.
            if (Connection.GetAuditReasons(AuditEventType.AccessDocContent).Count > 0)
            {
                ClickHandler.Text += "ExportReason('" + this.TransitionalURL + "?Key=' + pdfkey);};</script>\n";
                return;
            }
            else if (AutoLaunch)
            {
                // The current window moves to the transition page with close=true, and the handler
                // is invoked right away, so PDF generation starts as soon as the page loads.
                ClickHandler.Text += @" window.location.href='" + this.TransitionalURL + @"?Key=' + pdfkey + '&close=true';
                    };
                    document.getElementById('" + DownloadButton.ClientID + @"').onclick();";
            }
            else
            {
                if (Connection.GetAuditReasons(AuditEventType.AccessDocContent).Count > 0)
                    ClickHandler.Text += @"var xmlobj;
                        if(window.XMLHttpRequest)
                            xmlobj = new XMLHttpRequest();
                        else
                            xmlobj = new ActiveXObject('MSXML2.XMLHTTP');
                        xmlobj.open('GET', '" + this.ExportReasonURL + "?DocID=" + this.m_DocMgr.DocumentInfo.Id.ToString() + @"', false);
                        xmlobj.send('');
                        xmlobj.responseXML;";
                // The PDF opens in a new window and the dialog is hidden; returning false stops
                // the button from posting back.
                ClickHandler.Text += " window.open('" + this.TransitionalURL + @"?Key=' + pdfkey);
                    hidePdfDialog();
                    return false;
    };
";
            }
            ClickHandler.Text += "</script>\n";
        }

        protected override void Render(HtmlTextWriter writer)
        {
            // Only the children are written, with no wrapping tag for the control itself.
            RenderContents(writer);
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // Takes the base class's DisplayDiv out of the child controls before rendering so it
            // is not drawn with the dialog.
            this.Controls.Remove(this.DisplayDiv);
        }

    }
}
