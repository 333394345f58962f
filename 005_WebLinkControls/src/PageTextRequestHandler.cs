/*
 * Serves the text of one document page as an HTML fragment, optionally marked with search hits and
 * text annotations. ProcessRequest reads the document, page and option values from the query
 * string, checks volume read rights and loads the page text. It then either HTML-encodes the text
 * inside a pre block or builds a control tree with one nobr/span line per text line.
 * ApplyAnnotations maps each mark's character offset into that tree with FindOffset, splits spans
 * at the mark's start and end with SplitNode, and styles the spans between them with
 * ApplyAnnotation. The cursors passed by ref carry the scan position from one mark to the next.
 */
using System;
using System.IO;
using System.Text;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Drawing;

using WebLinkCommon;
using Obnevio.WebAccess.WebStorage;
using Obnevio.RepositoryAccess;
using System.Collections.Generic;
using WLConfigUtility;

namespace WebLinkControls
{
    class PageTextRequestHandler : DocumentDataHandler
    {
        /// <summary>
        /// m_control and the string table are rebuilt on each request, so the instance fields hold
        /// state for the current request only. int.Parse throws if i, p, dbid or showAnn is missing
        /// or is not a number.
        /// </summary>
        protected override void ProcessRequest(HttpRequest Request, HttpResponse Response, HttpSessionState Session, HttpServerUtility Server)
        {
            m_control = new HtmlGenericControl();
            m_strings = new Internationalizer();
            m_strings.LoadStrings();

            m_repository = Request.QueryString["r"];
            m_docId = int.Parse(Request.QueryString["i"]);
            m_pageNum = int.Parse(Request.QueryString["p"]);
            m_dbid = int.Parse(Request.QueryString["dbid"]);
            m_showAnn = int.Parse(Request.QueryString["showAnn"]);
            m_searchUUID = Request.QueryString["search"];

            Response.Clear();

            WLConnection ConnHelper = WLConnectionManager.GetConnectionHelper(Session, Request, true);
            DocumentInfo Doc = (DocumentInfo)ConnHelper.OpenEntries.GetEntry(m_docId, OpenOption.UseCached, ShortcutOption.FollowShortcut);

            // check whether user has volume read right
            VolumeRights groupRight = Volume.GetEffectiveRights(Doc.VolumeName, ConnHelper.Session);
            bool bHasReadRight = groupRight.HasFlag(VolumeRights.Volume_ReadRight);

            // Response.End stops the request by throwing ThreadAbortException. When the client is
            // no longer connected, nothing is written and processing goes on.
            if (!bHasReadRight && Response.IsClientConnected)
            {
                Response.Write(m_strings.GetString("STR_DOCUMENT_NO_VOLUME_READ_RIGHTS"));
                Response.End();
            }

            // A document with no pages is answered with the text-not-available string rather than
            // an error.
            DocumentPageCache PageCache = ConnHelper.PageCache.GetPages(ConnHelper, m_docId, OpenOption.UseCached);
            if (PageCache.GetPageCount() == 0)
            {
                if (Response.IsClientConnected)
                {
                    Response.Write(m_strings.GetString("STR_TEXT_NOT_AVAILABLE"));

                    Response.End();
                }
                return;
            }

            string RemainingText = string.Empty;

            PageInfo page = null;
            try
            {
                // A null page entry, or a page without a text layer, gets the same not-available
                // message.
                page = PageCache.GetPage(m_pageNum).LFPageInfo;
                if (page == null || page.HasText == false)
                {
                    if (Response.IsClientConnected)
                    {
                        Response.Write(m_strings.GetString("STR_TEXT_NOT_AVAILABLE"));

                        Response.End();
                    }
                    return;
                }

                // The whole page text is read into memory, and FindOffset later counts mark
                // offsets over exactly this text.
                using (StreamReader Reader = page.ReadTextPagePart())
                {
                    RemainingText = Reader.ReadToEnd();
                }
            }
            catch (Exception ex)
            {
                // no need to write error to response as thread has ended.
                if (!(ex is System.Threading.ThreadAbortException) && Response.IsClientConnected == true)
                {
                    Response.Write(ex.Message);

                    try
                    {
                        // Response.End is wrapped because it throws ThreadAbortException, which
                        // would otherwise escape this catch block.
                        Response.End();
                    }
                    catch (Exception) { }
                }

                return;
            }

            bool bFixedSpaceText = s_settings.FixedSpaceText;

            // The span tree is built only in proportional mode. In fixed-space mode m_control
            // stays empty, so every mark returns at its first bounds check in ApplyNodeStyle.
            if (!bFixedSpaceText)
                InsertBreaksAndSpans(RemainingText);

            if (m_showAnn != 0)
                ApplyAnnotations(page);


            StringBuilder Output = new StringBuilder();
            // Fixed-space text is encoded here, while the span tree is encoded through InnerText
            // when it is rendered.
            if (bFixedSpaceText)
            {
                Output.Append("<pre>");
                Output.Append(Server.HtmlEncode(RemainingText));
                Output.Append("</pre>");
            }
            else
            {
                HtmlTextWriter Writer = new HtmlTextWriter(new StringWriter(Output));
                m_control.RenderControl(Writer);
            }

            if (Response.IsClientConnected == true)
            {
                Response.Write(Output.ToString());
            }

            if (Response.IsClientConnected == true)
            {
                // Expires is in minutes, so the fragment may be cached for 10 minutes.
                // Response.End then sends the buffered output and stops the request.
                Response.Expires = 10;
                Response.Buffer = true;
                Response.End();
            }
        }

        /// <summary>
        /// Replaces \n with <br/>
        /// </summary>
        /// <param name="RemainingText">target text</param>
        private void InsertBreaksAndSpans(string RemainingText)
        {
            // Each line becomes a nobr holding one span, with a <br> literal between lines. The
            // text is cut at the newline rather than after it, so every line after the first keeps
            // its leading '\n', and the search resumes from index 1 to step past it. For "ab\ncd"
            // the children are nobr(span "ab"), <br>, nobr(span "\ncd"). Their span lengths, 2 and
            // 3, add up to the full text length of 5, so offsets counted by FindOffset match
            // positions in the page text.
            int Index = RemainingText.IndexOf('\n');
            while (Index >= 0)
            {
                HtmlGenericControl LineControl = new HtmlGenericControl("nobr");
                HtmlGenericControl SectionControl = new HtmlGenericControl("span");
                SectionControl.InnerText = RemainingText.Substring(0, Index);
                m_control.Controls.Add(LineControl);
                LineControl.Controls.Add(SectionControl);

                m_control.Controls.Add(new LiteralControl("<br>"));

                RemainingText = RemainingText.Substring(Index);

                Index = RemainingText.IndexOf('\n', 1);
            }

            // The text after the last newline, or the whole text when it has none, becomes the
            // final line. An empty text still yields one nobr with an empty span.
            HtmlGenericControl remainingLine = new HtmlGenericControl("nobr");

            HtmlGenericControl remainingSection = new HtmlGenericControl("span");
            remainingSection.InnerText = RemainingText;
            m_control.Controls.Add(remainingLine);

            remainingLine.Controls.Add(remainingSection);
        }

        /// <summary>
        /// Applies highlights, redactions, underlines and strikeouts
        /// </summary>
        /// <param name="page">Object containing all annotations</param>
        private void ApplyAnnotations(PageInfo page)
        {
            // One set of cursors is shared by every mark on the page. Each call continues from
            // where the previous one stopped, and FindOffset rescans from the start only when a
            // mark begins before the cursor.
            int Page = 0;
            int Line = 0;
            int Section = 0;
            int Char = 0;

            try
            {
                // Search hits are applied before stored annotations, and only when a search id was
                // passed. The last open search whose id matches is used; an unmatched id skips the
                // hits.
                if (!string.IsNullOrEmpty(m_searchUUID))
                {
                    Search search = null;
                    WLConnection ConnHelper = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, WLConnectionManager.VDirNameFromRequest(HttpContext.Current.Request),
                        page.Session.Repository.Name);
                    IList<OpenSearch> readOnlySearches = OpenSearchUtil.GetOpenSearchCacheAsReadOnlyList(HttpContext.Current.Session, HttpContext.Current.Request);
                    if (readOnlySearches != null)
                    {
                        foreach (OpenSearch os in readOnlySearches)
                        {
                            if (os.SearchUuid == m_searchUUID)
                            {
                                search = os.Search;
                            }
                        }
                    }

                    if (search != null)
                    {
                        DocumentInfo Doc = (DocumentInfo)ConnHelper.OpenEntries.GetEntry(m_docId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                        DocumentPageCache PageCache = ConnHelper.PageCache.GetPages(ConnHelper, m_docId, OpenOption.UseCached);
                        SearchHitHighlightReader searchHighlights = search.GetHitHighlights(Doc.Id, m_pageNum);

                        foreach (SearchHitHighlight highlight in searchHighlights)
                        {
                            // Hit offsets and lengths are passed straight through, and hits get
                            // only a CSS class, no colours.
                            ApplyNodeStyle(ref Char, ref Page, ref Line, ref Section, highlight.TextOffset, highlight.HitLength, "SearchHighlight", "", "");
                        }                        
                    }
                }

                ICollection<AnnotationBase> pageAnnotations = page.GetAnnotations();
                foreach (AnnotationBase annot in pageAnnotations)
                {
                    if (annot.AnnotationType == AnnotationType.Highlight)
                    {
                        HighlightAnnotation highlight = (HighlightAnnotation)annot;

                        // TextEnd is inclusive, so TextStart 5 and TextEnd 9 give a length of 5
                        // characters. Highlights set black text on the annotation's colour string.
                        ApplyNodeStyle(ref Char, ref Page, ref Line, ref Section, highlight.TextStart, highlight.TextEnd - highlight.TextStart + 1, "", "#000000", highlight.Color.ToString());
                    }
                    else if (annot.AnnotationType == AnnotationType.Redaction)
                    {
                        RedactionAnnotation redaction = (RedactionAnnotation)annot;

                        // Redactions are shown in this view as black text on a gray background.
                        ApplyNodeStyle(ref Char, ref Page, ref Line, ref Section, redaction.TextStart, redaction.TextEnd - redaction.TextStart + 1, "", "black", "gray");
                    }
                    else if (annot.AnnotationType == AnnotationType.Strikeout)
                    {
                        StrikeoutAnnotation strikeout = (StrikeoutAnnotation)annot;

                        // Strikeouts and underlines only add a CSS class and leave the colours as
                        // they are.
                        ApplyNodeStyle(ref Char, ref Page, ref Line, ref Section, strikeout.TextStart, strikeout.TextEnd - strikeout.TextStart + 1, "Strike", "", "");
                    }
                    else if (annot.AnnotationType == AnnotationType.Underline)
                    {
                        UnderlineAnnotation underline = (UnderlineAnnotation)annot;

                        ApplyNodeStyle(ref Char, ref Page, ref Line, ref Section, underline.TextStart, underline.TextEnd - underline.TextStart + 1, "Underline", "", "");
                    }
                }
            }
            catch (Exception ex)
            {
                // A page with only some of its marks would be sent as if it were whole, so the
                // failure ends the request instead.
                Logger.WriteLogEntry(ex, WLLogLevel.Error);
                throw;
            }
        }

        internal string ColorToString(Color SourceColor)
        {
            // Each channel is written as two lowercase hex digits, with a single digit padded by a
            // leading zero. R 10, G 255, B 0 becomes "0a", "ff", "00", giving "#0aff00".
            string ColorString;

            string Red = Convert.ToString(SourceColor.R, 16);
            if (Red.Length == 1)
                Red = "0" + Red;
            string Green = Convert.ToString(SourceColor.G, 16);
            if (Green.Length == 1)
                Green = "0" + Green;
            string Blue = Convert.ToString(SourceColor.B, 16);
            if (Blue.Length == 1)
                Blue = "0" + Blue;

            ColorString = "#" + Red + Green + Blue;

            return ColorString;
        }

        /// <param name="PageCursor">document offset; used to navigate remaining text</param>
        /// <param name="LineCursor">index of <nobr> elements in m_control.Controls</param>
        /// <param name="SectionCursor">index of <span> elements in <nobr> elements under m_control.Controls[LineCursor]</param>
        /// <param name="CharCursor">index into the current <span> element's text</param>
        /// <param name="HighlightOffset">Begining document offset of an annotation</param>
        /// <param name="HighlightLength">Number of characters to apply annotation to</param>
        /// <param name="ClassName">CSS Class name for annotation</param>
        /// <param name="FontColor">Hex value for text color</param>
        /// <param name="BackColor">Hex value for back color</param>
        private void ApplyNodeStyle(ref int PageCursor, ref int LineCursor, ref int SectionCursor, ref int CharCursor,
                                    int HighlightOffset, int HighlightLength, string ClassName, string FontColor, string BackColor)
        {
            // Locates the mark's start. An offset past the end of the text leaves LineCursor equal
            // to the child count, and the mark is skipped.
            FindOffset(HighlightOffset, ref PageCursor, ref LineCursor, ref SectionCursor, ref CharCursor);
            if (LineCursor < 0 || LineCursor >= m_control.Controls.Count) { return; }

            HtmlGenericControl Line = (HtmlGenericControl)m_control.Controls[LineCursor];
            if (SectionCursor < 0 || SectionCursor >= Line.Controls.Count) { return; }

            HtmlGenericControl Section = (HtmlGenericControl)Line.Controls[SectionCursor];
            // A start inside a span splits that span so the mark begins at a span boundary. The
            // cursor then points at the new right-hand span, at character 0.
            if (CharCursor > 0)
            {
                SplitNode(Section, SectionCursor, CharCursor);
                SectionCursor++;
                CharCursor = 0;
            }

            int oldLineCursor = LineCursor;
            int oldSectionCursor = SectionCursor;
            int oldCharCursor = CharCursor;

            // The end is found the same way, continuing from the start position. An end that falls
            // exactly at the end of a span gives a character index equal to that span's length,
            // and the split then adds an empty span after it.
            FindOffset(HighlightOffset + HighlightLength, ref PageCursor, ref LineCursor, ref SectionCursor, ref CharCursor);
            if (LineCursor < 0 || LineCursor >= m_control.Controls.Count) { return; }

            HtmlGenericControl EndLine = (HtmlGenericControl)m_control.Controls[LineCursor];
            if (SectionCursor < 0 || SectionCursor >= EndLine.Controls.Count) { return; }

            Section = (HtmlGenericControl)EndLine.Controls[SectionCursor];

            if (CharCursor > 0)
            {
                SplitNode(Section, SectionCursor, CharCursor);
                SectionCursor++;
                CharCursor = 0;
            }

            int newLineCursor = LineCursor;
            int newSectionCursor = SectionCursor;
            int newCharCursor = CharCursor;

            // A mark that crosses lines styles the rest of its start line, each whole line in
            // between, and the spans before the end cursor on its end line. Middle lines get the
            // style on their nobr element, and the type check skips the <br> literals. Within one
            // line, the spans from the start split up to, but not including, the end split are
            // styled.
            if (oldLineCursor < newLineCursor)
            {
                HtmlGenericControl NextLine;
                for (int i = oldSectionCursor; i < Line.Controls.Count; i++)
                {
                    NextLine = (HtmlGenericControl)Line.Controls[i];
                    ApplyAnnotation(NextLine, ClassName, FontColor, BackColor);
                }
                for (int i = (oldLineCursor + 1); i < newLineCursor; i++)
                {
                    if (m_control.Controls[i].GetType() == typeof(HtmlGenericControl))
                    {
                        NextLine = (HtmlGenericControl)m_control.Controls[i];
                        ApplyAnnotation(NextLine, ClassName, FontColor, BackColor);
                    }
                }
                for (int i = 0; i < newSectionCursor; i++)
                {
                    HtmlGenericControl next = (HtmlGenericControl)EndLine.Controls[i];
                    ApplyAnnotation(next, ClassName, FontColor, BackColor);
                }
            }
            else
            {
                HtmlGenericControl next;
                for (int i = oldSectionCursor; i < newSectionCursor; i++)
                {
                    next = (HtmlGenericControl)Line.Controls[i];
                    ApplyAnnotation(next, ClassName, FontColor, BackColor);
                }
            }
        }

        private void ApplyAnnotation(HtmlGenericControl Target, string ClassName, string FontColor, string BackColor)
        {
            // Classes accumulate, so a span that is both a search hit and underlined carries both
            // classes. Colours overwrite, so the last mark applied sets them.
            if (ClassName.Length > 0)
                Target.Attributes["class"] = string.IsNullOrEmpty(Target.Attributes["class"]) ? ClassName : Target.Attributes["class"] + " " + ClassName;
            if (FontColor.Length > 0)
                Target.Style["color"] = FontColor;
            if (BackColor.Length > 0)
                Target.Style["background-color"] = BackColor;
        }

        private HtmlGenericControl SplitNode(HtmlGenericControl ToSplit, int NodeIndex, int SplitIndex)
        {
            // The right part is inserted directly after the original in the same parent and takes
            // over its class and colours, so a span that is already marked keeps its look on both
            // halves. Splitting "hello" at 2 leaves "he" and inserts "llo".
            HtmlGenericControl NewNode = new HtmlGenericControl("span");
            NewNode.InnerText = ToSplit.InnerText.Substring(SplitIndex);
            ToSplit.InnerText = ToSplit.InnerText.Substring(0, SplitIndex);

            ToSplit.Parent.Controls.AddAt(NodeIndex + 1, NewNode);

            NewNode.Attributes["class"] = ToSplit.Attributes["class"];

            string ForegroundColor = string.IsNullOrEmpty(ToSplit.Attributes["color"]) ? ToSplit.Style["color"] : ToSplit.Attributes["color"];
            string BackgroundColor = string.IsNullOrEmpty(ToSplit.Attributes["background-color"]) ? ToSplit.Style["background-color"] : ToSplit.Attributes["background-color"];
            NewNode.Style["color"] = ForegroundColor;
            NewNode.Style["background-color"] = BackgroundColor;

            return NewNode;
        }


        private void FindOffset(int TargetOffset, ref int CurrentOffset, ref int LineIndex, ref int SectionIndex, ref int CharacterIndex)
        {
            // if we've moved backwards, reset
            if (CurrentOffset > TargetOffset)
            {
                LineIndex = 0;
                SectionIndex = 0;
                CharacterIndex = 0;
                CurrentOffset = 0;
            }

            // Walks the nobr lines, skipping <br> literals, and adds span text lengths to
            // CurrentOffset until the target falls inside or at the end of a span. A target equal
            // to a span's end offset is placed at the end of that span, not at the start of the
            // next one. A target past all the text ends the loop with LineIndex equal to the child
            // count.
            while (LineIndex < m_control.Controls.Count)
            {
                // find line
                while (m_control.Controls[LineIndex].GetType() == typeof(LiteralControl) && LineIndex < m_control.Controls.Count)
                {
                    LineIndex++;
                }
                HtmlGenericControl Line = (HtmlGenericControl)m_control.Controls[LineIndex];

                while (SectionIndex < Line.Controls.Count)
                {
                    HtmlGenericControl Text = (HtmlGenericControl)Line.Controls[SectionIndex];
                    if (TargetOffset - CurrentOffset <= Text.InnerText.Length)
                    {
                        CharacterIndex = TargetOffset - CurrentOffset;
                        CurrentOffset += CharacterIndex;
                        break;
                    }
                    else
                    {
                        CurrentOffset += Text.InnerText.Length;
                    }
                    SectionIndex++;
                }

                // Reaching the target stops the walk with every cursor in place; otherwise the
                // next line is scanned from its first span.
                if (CurrentOffset == TargetOffset)
                {
                    break;
                }
                else
                {
                    SectionIndex = 0;
                    LineIndex++;
                }
            }
        }

        string m_repository;
        int m_docId;
        int m_pageNum;
        int m_dbid;
        int m_showAnn;
        string m_searchUUID;
        Internationalizer m_strings;
        /// <summary>
        /// Root of the line tree built by InsertBreaksAndSpans and rendered in proportional mode.
        /// Its children alternate between nobr lines and &lt;br&gt; literals.
        /// </summary>
        HtmlControl m_control;
        /// <summary>
        /// Shared by every request; FixedSpaceText is read from it on each request.
        /// </summary>
        private static WLConfigUtility.GlobalSettings s_settings = new WLConfigUtility.GlobalSettings();
    }
}
