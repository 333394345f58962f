/*
 * Renders a page-range PDF download bar: two text boxes for the first and last page, three
 * localized labels, a download link and a generated client script that wires up the link. When the
 * link is clicked in the browser, the script asks the generator page synchronously to build the
 * PDF for the current document and range, reads back a key, and then either navigates to, opens,
 * or routes through an export-reason step to the transitional page. Child controls are built
 * during OnInit, so the StartPage and EndPage properties, SetPage and Disable all work on boxes
 * that already exist. A background thread, started once per type load, is handed the cache time
 * and the identity it should use.
 */
using System;
using System.IO;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Security;
using Util;
using WLConfigUtility;
using WebLinkCommon;
using System.Security.Principal;
using System.Threading;

using Obnevio.RepositoryAccess;
using System.Diagnostics.CodeAnalysis;

namespace WebLinkControls
{
    /// <summary>
    /// Page-range PDF download control; it builds on the document display base and uses its
    /// DisplayDiv, document manager and connection.
    /// </summary>
    [ToolboxData("<{0}:PDFToolbar runat=server></{0}:PDFToolbar>")]
    [Designer(typeof(PDFToolbarDesigner), typeof(IDesigner))]
    public sealed class PDFToolbar : DocumentDisplay
    {
        /// <summary>
        /// Holds the localized label texts; they are read in OnLoad after LoadStrings has filled
        /// it.
        /// </summary>
        private Internationalizer m_strings = new Internationalizer();
        
        /// <summary>
        /// When true, the generated script sends the browser to the PDF as soon as the page loads,
        /// instead of waiting for a click.
        /// </summary>
        private bool b_autoLaunch;

        private HtmlGenericControl FirstLabel;
        private HtmlGenericControl SecondLabel;
        private HtmlGenericControl ThirdLabel;
        private HtmlInputText StartPageBox;
        private HtmlInputText EndPageBox;
        private LinkButton DownloadLink;
        private HtmlGenericControl DownloadText;
        private LiteralControl ClickHandler;

        /// <summary>
        /// The three URL fields start as bare page names and are turned into application-root URLs
        /// in OnInit.
        /// </summary>
        private string m_TransitionalURL = PDFTransition;
        private string m_GeneratorURL = GeneratePDF;
        private string m_ExportReasonURL = ExportReason;

        private const string PDFTransition = "PDFTransition.aspx";
        private const string GeneratePDF = "GeneratePDF.aspx";
        private const string ExportReason = "ExportReason.aspx";

        /// <summary>
        /// Set by the first OnLoad in the process so that the PDF folder is wiped only once.
        /// </summary>
        internal static bool s_ClearedCache = false;

        [SuppressMessage("Microsoft.Performance", "CA1810:InitializeReferenceTypeStaticFieldsInline", Justification = "Must catch initial failure from the starting thread, so instantiation will occur inside the class constructor.")]
        static PDFToolbar()
        {
            // Runs once, when the type is first used; it hands the background thread the Windows
            // identity of the thread that loads the type, then starts the thread.
            PDFDeleterThread.s_ToImpersonate = WindowsIdentity.GetCurrent();
            Thread T = new Thread(PDFDeleterThread.MonitorCache);
            T.Start();
        }

        public LinkButton GetDownLoadLink
        {
            get
            {
                return DownloadLink;
            }
        }

        /// <summary>
        /// Stored on the background thread's static field, so every instance shares one cache time.
        /// </summary>
        [DefaultValue(10)]
        public int PDFCacheTime
        {
            get
            {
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

        /// <summary>
        /// Parses the text box on each read; text that is not a number, such as "abc", gives 1,
        /// while "12" gives 12.
        /// </summary>
        [DefaultValue(1)]
        public int StartPage
        {
            get
            {
                EnsureChildControls();
                int tmp;
                try
                {
                    tmp = Convert.ToInt32(StartPageBox.Value);
                }
                catch
                {
                    return 1;
                }
                return tmp;
            }
            set
            {
                EnsureChildControls();
                StartPageBox.Value = value.ToString();
            }
        }

        /// <summary>
        /// Same parsing as StartPage, so a box that holds no number also reports 1 here, not the
        /// page count.
        /// </summary>
        public int EndPage
        {
            get
            {
                EnsureChildControls();
                int tmp;
                try
                {
                    tmp = Convert.ToInt32(EndPageBox.Value);
                }
                catch
                {
                    return 1;
                }
                return tmp;
            }
            set
            {
                EnsureChildControls();
                EndPageBox.Value = value.ToString();
            }
        }

        [DefaultValue(ExportReason)]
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

        [DefaultValue(PDFTransition)]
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

        [DefaultValue(GeneratePDF)]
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

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            // Fix-up URLs so they are absolute and resolved
            m_TransitionalURL = Page.ResolveUrl("~/" + PDFTransition);
            // ResolveUrl turns "~/GeneratePDF.aspx" into a path from the application root, so the
            // script works from any folder.
            m_GeneratorURL = Page.ResolveUrl("~/" + GeneratePDF);
            m_ExportReasonURL = Page.ResolveUrl("~/" + ExportReason);

            // Builds the boxes here so that properties and SetPage can be used before OnLoad.
            EnsureChildControls();
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();


            // Shows the bar inline, so the labels, boxes and link sit on one line.
            DisplayDiv.Style["display"] = "inline";
            FirstLabel = new HtmlGenericControl("span");
            FirstLabel.Attributes["class"] = "PDFLabel1";
            StartPageBox = new HtmlInputText();
            // The fixed IDs give stable ClientIDs, which the generated script uses to read the box
            // values in the browser.
            StartPageBox.ID = "StartPageBox";
            StartPageBox.Size = 3;
            StartPageBox.Attributes["class"] = "PDFStartPageBox";
            SecondLabel = new HtmlGenericControl("span");
            SecondLabel.Attributes["class"] = "PDFLabel2";
            EndPageBox = new HtmlInputText();
            EndPageBox.ID = "EndPageBox";
            EndPageBox.Size = 3;
            EndPageBox.Attributes["class"] = "PDFEndPageBox";
            ThirdLabel = new HtmlGenericControl("span");
            ThirdLabel.Attributes["class"] = "PDFLabel3";
            DownloadLink = new LinkButton();
            DownloadLink.ID = "PDFDownloadLink";
            DownloadLink.Attributes["class"] = "PDFDownloadLink";
            DownloadLink.Attributes["onmouseover"] = "this.className='PDFDownloadLinkOver';";
            DownloadLink.Attributes["onmouseout"] = "this.className='PDFDownloadLink';";
            DownloadText = new HtmlGenericControl("span");
            DownloadText.Attributes["class"] = "InvisibleText";
            ClickHandler = new LiteralControl();
            // The order in which controls are added is the order they render in: label, start box,
            // label, end box, label, link, then the script.
            DisplayDiv.Controls.Add(FirstLabel);
            DisplayDiv.Controls.Add(StartPageBox);
            DisplayDiv.Controls.Add(SecondLabel);
            DisplayDiv.Controls.Add(EndPageBox);
            DisplayDiv.Controls.Add(ThirdLabel);
            DisplayDiv.Controls.Add(DownloadLink);
            // The hidden span inside the link carries its text for screen readers, while the CSS
            // class shows the link as a button.
            DownloadLink.Controls.Add(DownloadText);
            DisplayDiv.Controls.Add(ClickHandler);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            m_strings.LoadStrings();
            
            if (s_ClearedCache == false)
            {
                s_ClearedCache = true;
                try
                {
                    // Removes cached PDFs left under the page's PDF folder; any failure, such as a
                    // missing folder, is ignored.
                    Directory.Delete(Page.MapPath("PDF"), true);
                }
                catch
                {
                }
            }

            // The script builds the generator URL from the document id (0 when no document is
            // loaded) and the current box values, makes a blocking GET, runs the first script
            // element of the XML reply, and reads the text of its key element. The onclick
            // function is left open here; each branch below closes it.
            ClickHandler.Text = "<script language=\"javascript\">\n" +
                "\tdocument.getElementById(\"" + DownloadLink.ClientID + "\").onclick = function() {\n" +
                "\t\tvar pdfurl = \"" + GeneratorURL + "?Key=" + (m_DocMgr.DocumentInfo != null ? m_DocMgr.DocumentInfo.Id : 0)
                + "&StartPage=\" + document.getElementById(\"" + StartPageBox.ClientID + "\").value + \"&EndPage=\" + document.getElementById(\"" + EndPageBox.ClientID + "\").value;\n\t\t" +
                "var xmlobj;\n\t\t" +
                "if(window.XMLHttpRequest)\n" +
                "\t\t\txmlobj = new XMLHttpRequest();\n" +
                "\t\telse\n" +
                "\t\t\txmlobj = new ActiveXObject(\"Msxml2.XMLHTTP\");\n" +
                "\t\txmlobj.open(\"GET\", pdfurl, false);\n" +
                "\t\txmlobj.send(\"\");\n" +
                "\t\tvar xmldom = xmlobj.responseXML;\n" +
                "\t\tvar xmlscripts = xmldom.getElementsByTagName(\"script\");\n" +
                "\t\tif(xmlscripts.length > 0)\n" +
                "\t\t{\n" +
                "\t\t\teval(xmlscripts.item(0).childNodes.item(0).nodeValue);\n" +
                "\t\t}\n" +
                "\t\tvar pdfkey = xmldom.getElementsByTagName(\"key\").item(0).childNodes.item(0).nodeValue;\n";

            // When export reasons are configured and third-party access is audited, the click
            // routes through ExportReason and the handler is closed inside this string, before
            // the shared closing tag is appended.
            if (Connection.Session.SuccessAuditMask.HasFlag(AuditClasses.ThirdPartyAccess) && Connection.GetAuditReasons(Obnevio.RepositoryAccess.Audit.AuditEventType.Export).Count > 0)
            {
                // Passes the transitional URL with the key to the page's ExportReason function and
                // closes the click handler on the same line.
                ClickHandler.Text += "ExportReason(\"" + TransitionalURL + "?Key=\" + pdfkey);};\n";
            }
            else if (AutoLaunch)
            {
                // Sends the browser straight to the PDF and closes the handler.
                ClickHandler.Text += " window.location.href=\"" + TransitionalURL + "?Key=\" + pdfkey;\n";
                ClickHandler.Text += "};\n";
                // Calls the handler right after defining it, so the PDF is generated and opened
                // during page load.
                ClickHandler.Text += "document.getElementById(\"" + DownloadLink.ClientID + "\").onclick();";
            }
            else
            {
                // With third-party access audited but no export reasons, the script first makes a
                // blocking GET to the export-reason page for this document id, then opens the PDF.
                if (Connection.Session.SuccessAuditMask.HasFlag(AuditClasses.ThirdPartyAccess))
                {
                    ClickHandler.Text += "var xmlobj;\n";
                    ClickHandler.Text += "if(window.XMLHttpRequest)\n";
                    ClickHandler.Text += "    xmlobj = new XMLHttpRequest();\n";
                    ClickHandler.Text += "else\n";
                    ClickHandler.Text += "    xmlobj = new ActiveXObject(\"MSXML2.XMLHTTP\");\n";
                    ClickHandler.Text += "xmlobj.open(\"GET\", \"" + ExportReasonURL + "?DocID=" + m_DocMgr.DocumentInfo.Id.ToString() + "\", false);\n";
                    ClickHandler.Text += "xmlobj.send(\"\");\n";
                    ClickHandler.Text += "xmlobj.responseXML;\n";
                }
                // Opens the PDF in a new window.
                ClickHandler.Text += " window.open(\"" + TransitionalURL + "?Key=\" + pdfkey);\n";
                ClickHandler.Text += "};\n";
            }
            // All three branches share this closing tag.
            ClickHandler.Text += "</script>\n";

            // Defaults and label texts are set only on the first request; on postbacks the boxes
            // keep what the user typed.
            if (!Page.IsPostBack)
            {
                try
                {
                    EnsureChildControls();

                    if (StartPageBox.Value.Length == 0)
                    {
                        StartPage = 1;
                    }

                    if (EndPageBox.Value.Length == 0)
                    {
                        // An empty end box takes the document's page count, so the default range
                        // is the whole document.
                        EndPage = m_DocMgr.DocumentInfo.PageCount;
                    }

                    FirstLabel.InnerText = m_strings.GetString("STR_PDF_DOWNLOAD_1");
                    SecondLabel.InnerText = m_strings.GetString("STR_PDF_DOWNLOAD_2");
                    ThirdLabel.InnerText = m_strings.GetString("STR_PDF_DOWNLOAD_3");
                    DownloadLink.ToolTip = m_strings.GetString("STR_DOWNLOAD_PDF");
                    DownloadText.InnerText = m_strings.GetString("STR_DOWNLOAD_PDF");
                }
                catch (ObnevioRepositoryException LE)
                {
                    // A repository error that means the connection dropped also raises
                    // OnDisconnected before it is reported.
                    if (LFError.IsDisconnected(LE))
                        OnDisconnected(new EventArgs());
                    
                    // JSEscape makes the message safe to place inside the single-quoted alert
                    // string.
                    Controls.Add(new LiteralControl("<script language=javascript>alert('" + Util.StringExtensions.JSEscape(LE.Message) + "');</script>"));
                    Logger.WriteLogEntry(LE, WLLogLevel.MAX);
                }
                catch (Exception E)
                {                    
                    Controls.Add(new LiteralControl("<script language=javascript>alert('" + Util.StringExtensions.JSEscape(E.Message) + "');</script>"));
                    Logger.WriteLogEntry(E, WLLogLevel.MAX);                    
                }
            }
        }

        /// <summary>
        /// Narrows the range to the shown page. For example, page 4 of a 10-page document gives 4
        /// to 4, and page 5 of a 3-page document gives StartPage 5 and EndPage 3.
        /// </summary>
        public override void SetPage(PageInfo SourcePage, int PageNumber)
        {
            base.SetPage(SourcePage, PageNumber);
            StartPage = PageNumber;
            EndPage = System.Math.Min(PageNumber, m_DocMgr.DocumentInfo.PageCount);
            // A document with no pages cannot be exported, so the controls are switched off.
            if (m_DocMgr.DocumentInfo.PageCount == 0)
            {
                Disable();
            }
        }

        public void Disable()
        {
            // Empties the hover handlers so the disabled class is not replaced when the mouse
            // passes over the link.
            DownloadLink.Attributes["class"] = "PDFDownloadLinkDisabled";
            DownloadLink.Attributes["onmouseover"] = "";
            DownloadLink.Attributes["onmouseout"] = "";
            DownloadLink.Enabled = false;
            StartPageBox.Disabled = true;
            EndPageBox.Disabled = true;
        }
    }

}
