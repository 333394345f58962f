using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Obnevio.RepositoryAccess;
using WebLinkCommon;
using WLConfigUtility;
using Util;

namespace WebLinkControls
{
    /// <summary>
    /// Lists the annotations of the page shown in the document viewer (the annotations tab): each
    /// annotation's type, creator and date, its text or attachment, its comment and, for sticky
    /// notes, its history. The same list is sent to the browser by AnnotationsInfoHandler when the
    /// page changes there.
    /// </summary>
    [ToolboxData("<{0}:AnnotationsDisplay runat=server></{0}:AnnotationsDisplay>")]
    public sealed class AnnotationsDisplay : DocumentDisplay
    {
        private LiteralControl m_innerControl;

        public AnnotationsDisplay()
            : base()
        {
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();
            DisplayDiv.Attributes["class"] = "AnnotationsDisplay";
            m_innerControl = new LiteralControl();
            DisplayDiv.Controls.Add(m_innerControl);
        }

        /// <summary>
        /// Lists the annotations of the current page. The page is looked up here, since on a
        /// postback the page number toolbar hands over the document again but not the page.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            EnsureChildControls();

            try
            {
                if (!Visible || m_DocMgr.DocumentInfo == null)
                {
                    return;
                }

                PageInfo page = null;
                if (PageNumber > 0)
                {
                    DocumentPageCache pages = m_DocMgr.DocumentPages ?? Connection.PageCache.GetPages(Connection, m_DocMgr.DocumentInfo.Id, OpenOption.UseCached);
                    page = pages.GetPage(PageNumber).LFPageInfo;
                }

                // A connection without a database id (cloud mode) gives 0.
                int dbid = 0;
                int.TryParse(Connection.DBID, out dbid);
                m_innerControl.Text = GetAnnInnerHTML(dbid, page, true);
            }
            catch (ObnevioRepositoryException err)
            {
                if (LFError.IsDisconnected(err))
                    OnDisconnected(new EventArgs());

                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + err.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(err, WLLogLevel.Error);
            }
            catch (Exception err)
            {
                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + err.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(err, WLLogLevel.Error);
            }
        }

        /// <summary>
        /// The HTML of the annotation list of a page, all repository text HTML-encoded. Sticky notes
        /// and attachments are numbered per type in page order, as AnnotationsInfoHandler and
        /// AttachmentFileHandler count them, so an attachment links to
        /// doc/{id}/Attachment{page}-{n}.aspx. A page without annotations, or no page, gives the
        /// localized "no annotations" text.
        /// </summary>
        /// <param name="dbid">Database id put into the attachment links.</param>
        /// <param name="page">The page; may be null.</param>
        /// <param name="includeHistory">Whether sticky notes list their earlier texts. The handler
        /// sends the history separately, so it asks without.</param>
        public static string GetAnnInnerHTML(int dbid, PageInfo page, bool includeHistory)
        {
            Internationalizer strings = new Internationalizer();
            strings.LoadStrings();

            ICollection<AnnotationBase> annotations = (page == null) ? null : page.GetAnnotations();
            if (annotations == null || annotations.Count == 0)
            {
                return "<div class=\"AnnotationsDisplayEmpty\">" + HttpUtility.HtmlEncode(strings.GetString("NO_PAGE_ANNOTATIONS")) + "</div>";
            }

            StringBuilder sb = new StringBuilder();
            int noteCount = 0;
            int attachmentCount = 0;
            foreach (AnnotationBase ann in annotations)
            {
                string title = GetAnnTypeName(ann.AnnotationType, strings);
                string text = null;
                string linkText = null;
                string linkRef = null;
                IList<NoteHistoryRecord> history = null;

                switch (ann.AnnotationType)
                {
                    case AnnotationType.StickyNote:
                        noteCount++;
                        title = string.Format(strings.GetString("STR_STICKY_NOTE_NUMBER"), noteCount);
                        NoteAnnotation note = (NoteAnnotation)ann;
                        text = note.Text;
                        if (includeHistory)
                        {
                            history = note.GetHistory();
                        }
                        break;
                    case AnnotationType.Attachment:
                        attachmentCount++;
                        title += " " + attachmentCount.ToString();
                        linkText = ((Obnevio.RepositoryAccess.AttachmentAnnotation)ann).FileName;
                        linkRef = VirtualPathUtility.ToAbsolute(string.Format("~/doc/{0}/Attachment{1}-{2}.aspx?dbid={3}", page.EntryId, page.PageNumber, attachmentCount, dbid));
                        break;
                    case AnnotationType.TextBox:
                        text = ((TextBoxAnnotation)ann).Text;
                        break;
                    case AnnotationType.Callout:
                        text = ((CalloutAnnotation)ann).Text;
                        break;
                }

                sb.Append("<div class=\"AnnotationsDisplayItem\">");
                sb.AppendFormat("<div class=\"AnnotationsDisplayTitle\">{0}</div>", HttpUtility.HtmlEncode(title));
                sb.AppendFormat("<div class=\"AnnotationsDisplayCreator\">{0} {1}</div>",
                    HttpUtility.HtmlEncode(AccountNameCache.Lookup(ann.Creator, page.Session)),
                    HttpUtility.HtmlEncode(ann.Created.ToString("g")));
                if (!string.IsNullOrEmpty(text))
                {
                    sb.AppendFormat("<div class=\"AnnotationsDisplayText\">{0}</div>", HttpUtility.HtmlEncode(text));
                }
                if (linkRef != null)
                {
                    sb.AppendFormat("<div class=\"AnnotationsDisplayAttachment\"><a href=\"{0}\" target=\"_blank\">{1}</a></div>",
                        HttpUtility.HtmlAttributeEncode(linkRef), HttpUtility.HtmlEncode(linkText));
                }
                if (!string.IsNullOrEmpty(ann.Comment))
                {
                    sb.AppendFormat("<div class=\"AnnotationsDisplayComment\">{0}</div>", HttpUtility.HtmlEncode(ann.Comment));
                }
                if (history != null && history.Count > 0)
                {
                    sb.AppendFormat("<div class=\"AnnotationsDisplayHistory\"><div class=\"AnnotationsDisplayHistoryTitle\">{0}</div>", HttpUtility.HtmlEncode(strings.GetString("STR_HISTORY")));
                    foreach (NoteHistoryRecord record in history)
                    {
                        // e.g. "Modified by jsmith 5/3/2024 10:15 AM", then that version's text
                        string modifiedBy = strings.GetString("STR_MODIFIED_BY_TEXT") + " " +
                            AccountNameCache.Lookup(record.User.ToSid(), page.Session) + " " + record.ModificationDate.ToString("g");
                        sb.AppendFormat("<div class=\"AnnotationsDisplayHistoryItem\"><div>{0}</div><div>{1}</div></div>",
                            HttpUtility.HtmlEncode(modifiedBy), HttpUtility.HtmlEncode(record.Text));
                    }
                    sb.Append("</div>");
                }
                sb.Append("</div>");
            }
            return sb.ToString();
        }

        /// <summary>
        /// The localized name of an annotation type; types without their own name are "unknown".
        /// </summary>
        private static string GetAnnTypeName(AnnotationType type, Internationalizer strings)
        {
            switch (type)
            {
                case AnnotationType.StickyNote:
                    return strings.GetString("STR_STICKY_NOTE");
                case AnnotationType.Attachment:
                    return strings.GetString("STR_ATTACHMENT");
                case AnnotationType.Highlight:
                case AnnotationType.HighlightReason:
                    return strings.GetString("STR_HIGHLIGHT");
                case AnnotationType.Redaction:
                    return strings.GetString("STR_BLACKOUT");
                case AnnotationType.Underline:
                    return strings.GetString("STR_UNDERLINE");
                case AnnotationType.Strikeout:
                    return strings.GetString("STR_STRIKEOUT");
                case AnnotationType.TextBox:
                    return strings.GetString("STR_TEXTBOX");
                case AnnotationType.Callout:
                    return strings.GetString("STR_CALLOUT");
                default:
                    return strings.GetString("STR_UNKNOWN");
            }
        }
    }
}
