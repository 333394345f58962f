/*
 * Renders one page's stored text as HTML lines, then marks search hits and text annotations on it.
 * On pre-render the page text is read from the repository and split at each newline into a nobr
 * element holding one span. ApplyNodeStyle maps each character range onto lines and spans through
 * FindOffset, splits spans with SplitNode so the range starts and ends on span edges, and styles
 * the spans between through ApplyAnnotation. Four cursors passed by reference carry FindOffset's
 * position from one range to the next. ThemeHelper separately builds a stylesheet link and a style
 * block from customization settings.
 */
using System;
using System.IO;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.Serialization;
using Util;

using Obnevio.RepositoryAccess;
using Obnevio.DocumentServices;
using WLConfigUtility;
using WebLinkCommon;

namespace WebLinkControls {
	/// <summary>
	/// Control that renders the text of a page.
	/// </summary>

	[ToolboxData("<{0}:TextDisplay runat=server></{0}:TextDisplay>")]
    [Designer(typeof(TextDisplayDesigner), typeof(IDesigner))]
    public sealed class TextDisplay : DocumentDisplayWithSearch {

        /// <summary>
        /// Span that shows a message when the page has no text or reading it fails. It is added to
        /// the display div ahead of the style literal and the text lines, and having no child
        /// controls it adds nothing to the offset count that FindOffset builds.
        /// </summary>
        System.Web.UI.HtmlControls.HtmlGenericControl ErrorText;
        /// <summary>
        /// Created and loaded in OnLoad, so OnPreRender relies on OnLoad having run first to look
        /// up its messages.
        /// </summary>
        private Internationalizer m_strings;

        /// <summary>
        /// Class constructor.
        /// </summary>
        public TextDisplay() : base() {}

		/// <summary>
		/// Builds the fixed children of the display div: the error span and a style block for the
		/// Strike and Underline classes used by strikeout and underline annotations, including the
		/// case where one span carries both classes.
		/// </summary>
		protected override void CreateChildControls() {
			base.CreateChildControls();
			// The line controls are rebuilt on every pre-render, so view state is turned off for
			// the div rather than persisting them.
			this.DisplayDiv.EnableViewState = false;
			this.DisplayDiv.Attributes["class"] = "TextDisplayDiv";

			this.ErrorText = new System.Web.UI.HtmlControls.HtmlGenericControl("span");
			this.ErrorText.Attributes["class"] = "TextDisplayError";
			this.DisplayDiv.Controls.Add(ErrorText);

			this.DisplayDiv.Controls.Add(new LiteralControl("<style>.TextDisplayDiv .Strike {text-decoration:line-through;} .TextDisplayDiv .Underline { text-decoration:underline; } .TextDisplayDiv .Underline.Strike { text-decoration:underline line-through; }</style>"));
        }

        protected override void OnLoad(System.EventArgs e) {
            base.OnLoad(e);

            // Strings are loaded here rather than in the constructor, so m_strings is null until
            // OnLoad runs.
            m_strings = new Internationalizer();
            m_strings.LoadStrings();

            // The client script that shows the pages the pager publishes, after the jQuery it needs.
            Page.ClientScript.RegisterClientScriptInclude("jQuery", Page.ClientScript.GetWebResourceUrl(typeof(TextDisplay), "WebLinkControls.javascript.resources.jQuery.res.js"));
            Page.ClientScript.RegisterClientScriptInclude("PageDisplay8", Page.ClientScript.GetWebResourceUrl(typeof(TextDisplay), "WebLinkControls.javascript.resources.PageDisplay8.res.js"));
        }

        /// <summary>
        /// Does all the rendering work for the page. It shows a message and stops when the document
        /// has no pages or the page has no text. Otherwise it registers the client page script,
        /// reads the text and builds one line element per newline. It then applies search hits
        /// before annotations, so annotation styles land on spans already split for hits.
        /// </summary>
        protected override void OnPreRender(System.EventArgs e) {
            base.OnPreRender(e);

            // A hidden control skips the repository read and the line building entirely.
            if (!this.Visible) {
                return;
            }

            // A document with no pages has no page info to fetch, so the message is shown before
            // any page lookup.
            if (m_DocMgr.DocumentInfo.PageCount == 0) {
                ErrorText.InnerText = m_strings.GetString("STR_TEXT_NOT_AVAILABLE"); ;
                return;
            }

            // A page the pager publishes as "PageChange" gets its text from the page text handler.
            string pageTextUrl = ResolveUrl("~/PageTextData.aspx?i=" + m_DocMgr.DocumentInfo.Id + "&p={0}&showAnn=1&" + Connection.DbOrRepoParam);
            // Keyed on the ClientID, so each TextDisplay on a page registers its own startup
            // script. The {0} is left as it is in the URL handed to the script, and the URL is
            // escaped with JSEscape before it goes inside the JavaScript string literal.
            Page.ClientScript.RegisterStartupScript(typeof(TextDisplay), "PageDisplay8" + ClientID,
                "$(document).ready(function() { new PageDisplay8(\"" + DisplayDiv.ClientID + "\", \"" + pageTextUrl.JSEscape() + "\"); });", true);

			string t;

			try {
				// Make sure we have a pageinfo
				if (m_Page == null) {
					// Only when m_Page is still null is the page fetched by this.PageNumber; a
					// page already set is used as it is.
					m_Page = m_DocMgr.DocumentInfo.GetPageInfo(this.PageNumber);
				}

				if (!m_Page.HasText) {
					ErrorText.InnerText = m_strings.GetString("STR_TEXT_NOT_AVAILABLE"); ;
					return;
				}

				// The reader is disposed once the whole text is in t, so everything after this
				// works only on the string.
				using (System.IO.StreamReader OCRFile = m_Page.ReadTextPagePart()) {
					t = OCRFile.ReadToEnd();
				}
            } catch (ObnevioRepositoryException ex) {
                // A disconnected session raises the Disconnected event first; the message is then
                // shown and logged like any other failure, and no lines are built.
                if (LFError.IsDisconnected(ex)) {
                    OnDisconnected(new EventArgs());
                }
                ErrorText.InnerText = ex.Message;
                Logger.WriteLogEntry(ex, WLLogLevel.Error);
                return;
			} catch (Exception ex) {
				ErrorText.InnerText = ex.Message;
				Logger.WriteLogEntry(ex, WLLogLevel.Error);
				return;
            }

			// Each span after the first keeps the newline that starts its line, because t is cut
			// at the newline, not after it, and the next search starts at index 1. For "ab" +
			// newline + "cd" the spans hold "ab" (2 chars) and newline + "cd" (3 chars), summing
			// to the text length 5. Since the span texts join back into the full text, a character
			// offset is found by adding span lengths.
			int eolpos = t.IndexOf('\n');

			// Add each line
			while (eolpos >= 0) {
				System.Web.UI.HtmlControls.HtmlGenericControl LineDiv = new System.Web.UI.HtmlControls.HtmlGenericControl("nobr");
				System.Web.UI.HtmlControls.HtmlGenericControl LineText = new System.Web.UI.HtmlControls.HtmlGenericControl("span");
				LineText.InnerText = t.Substring(0, eolpos);

				this.DisplayDiv.Controls.Add(LineDiv);
				LineDiv.Controls.Add(LineText);
				// The br literal sits between line elements. FindOffset skips literals and
				// ApplyNodeStyle's middle-line loop checks the type, so the br never counts toward
				// offsets.
				this.DisplayDiv.Controls.Add(new LiteralControl("<br>"));

				t = t.Substring(eolpos);
				eolpos = t.IndexOf('\n', 1);
			}

			// Add the last line
			System.Web.UI.HtmlControls.HtmlGenericControl CurrentLineDiv = new System.Web.UI.HtmlControls.HtmlGenericControl("nobr");
			// Text after the last newline, or the whole text when there is none, becomes a final
			// line with no br after it; an empty page text still yields one empty span.
			System.Web.UI.HtmlControls.HtmlGenericControl CurrentLineText = new System.Web.UI.HtmlControls.HtmlGenericControl("span");
			CurrentLineText.InnerText = t;

			this.DisplayDiv.Controls.Add(CurrentLineDiv);
			CurrentLineDiv.Controls.Add(CurrentLineText);
            
			// Shared cursor state for every ApplyNodeStyle call below: the character offset
			// reached, the line index in DisplayDiv.Controls, the span within that line and the
			// character within that span. Ranges in ascending order are found by walking forward;
			// a range starting before the cursor restarts the walk from the first control.
			int PageCursor = 0;
            int LineCursor = 0;
			int SectionCursor = 0;
			int CharCursor = 0;
            
			// Any exception from here on is swallowed by the empty catch, so the text still
			// renders with the ranges styled before it.
			try {
				Search SourceSearch = this.SourceSearch;

				if (SourceSearch != null) {
					// Search hits give a start offset and a length directly and only add the
					// SearchHighlight class; nothing is highlighted when no source search is set.
					SearchHitHighlightReader SearchHits = SourceSearch.GetHitHighlights(m_DocMgr.DocumentInfo.Id, this.m_Page.PageNumber);
					foreach (SearchHitHighlight CurrentHighlight in SearchHits) {
						ApplyNodeStyle(ref PageCursor, ref LineCursor, ref SectionCursor, ref CharCursor, CurrentHighlight.TextOffset, CurrentHighlight.HitLength, "SearchHighlight", "", "");
					}
				}

				// Each annotation's TextEnd is inclusive, hence the +1: TextStart 5 and TextEnd 9
				// give length 5, covering offsets 5 to 9. Annotation types other than the four
				// below are ignored.
				ICollection<AnnotationBase> Annotations = m_Page.GetAnnotations();

				foreach (AnnotationBase a in Annotations) {

					// Highlight sets black text on the annotation's Color as returned by
					// ToString(); redaction sets black on gray; strikeout and underline only add a
					// class.
					if (a.AnnotationType == Obnevio.RepositoryAccess.AnnotationType.Highlight) {
						HighlightAnnotation CurrentHighlight = (HighlightAnnotation)a;
						ApplyNodeStyle(ref PageCursor, ref LineCursor, ref SectionCursor, ref CharCursor, CurrentHighlight.TextStart, CurrentHighlight.TextEnd - CurrentHighlight.TextStart + 1, "", "#000000", CurrentHighlight.Color.ToString());
					} else if (a.AnnotationType == Obnevio.RepositoryAccess.AnnotationType.Redaction) {
						RedactionAnnotation CurrentRedaction = (RedactionAnnotation)a;
						ApplyNodeStyle(ref PageCursor, ref LineCursor, ref SectionCursor, ref CharCursor, CurrentRedaction.TextStart, CurrentRedaction.TextEnd - CurrentRedaction.TextStart + 1, "", "black", "gray");
					} else if (a.AnnotationType == Obnevio.RepositoryAccess.AnnotationType.Strikeout) {
						StrikeoutAnnotation CurrentStrikeout = (StrikeoutAnnotation)a;
						ApplyNodeStyle(ref PageCursor, ref LineCursor, ref SectionCursor, ref CharCursor, CurrentStrikeout.TextStart, CurrentStrikeout.TextEnd - CurrentStrikeout.TextStart + 1, "Strike", "", "");
					} else if (a.AnnotationType == Obnevio.RepositoryAccess.AnnotationType.Underline) {
						UnderlineAnnotation CurrentUnderline = (UnderlineAnnotation)a;
						ApplyNodeStyle(ref PageCursor, ref LineCursor, ref SectionCursor, ref CharCursor, CurrentUnderline.TextStart, CurrentUnderline.TextEnd - CurrentUnderline.TextStart + 1, "Underline", "", "");
					}
				}
			} catch {
			}
        }

        /// <summary>
        /// Builds a #rrggbb string from the red, green and blue bytes in lowercase hex, ignoring
        /// alpha. Each one-digit value gets a leading zero, so R 255, G 8, B 0 give ff, 08 and 00,
        /// making "#ff0800".
        /// </summary>
        internal static string ColorToString(System.Drawing.Color SourceColor) {
            string ColorString;

            ColorString = System.Convert.ToString(SourceColor.R, 16);
            if (ColorString.Length == 1) {
                ColorString = '0' + ColorString;
            }

            string GreenValue = System.Convert.ToString(SourceColor.G, 16);
            if (GreenValue.Length == 1) {
                GreenValue = '0' + GreenValue;
            }
            ColorString = ColorString + GreenValue;

            string BlueValue = System.Convert.ToString(SourceColor.B, 16);
            if (BlueValue.Length == 1) {
                BlueValue = '0' + BlueValue;
            }
            ColorString = ColorString + BlueValue;
            ColorString = '#' + ColorString;
            return ColorString;
        }

        /// <summary>
        /// Styles the characters from HighlightOffset up to, but not including, HighlightOffset +
        /// HighlightLength. Both ends are found with FindOffset, and an end inside a span splits
        /// that span so the range covers whole spans. Styling covers the tail of the starting line,
        /// every whole line between and the head of the ending line, or just the spans between the
        /// two ends when both are on one line. An end outside the lines or spans stops the method,
        /// after any split already made at the start.
        /// </summary>
        private void ApplyNodeStyle(ref int PageCursor, ref int LineCursor, ref int SectionCursor, ref int CharCursor, int HighlightOffset, int HighlightLength, string ClassName, string FontColor, string BackColor) {
            this.FindOffset(HighlightOffset, ref PageCursor, ref LineCursor, ref SectionCursor, ref CharCursor);

            if (LineCursor < 0 || LineCursor >= this.DisplayDiv.Controls.Count)
                return;

            System.Web.UI.HtmlControls.HtmlGenericControl StartingLine = (System.Web.UI.HtmlControls.HtmlGenericControl)(DisplayDiv.Controls[LineCursor]);

            if (SectionCursor < 0 || SectionCursor >= StartingLine.Controls.Count)
                return;

            System.Web.UI.HtmlControls.HtmlGenericControl StartingSection = (System.Web.UI.HtmlControls.HtmlGenericControl)(StartingLine.Controls[SectionCursor]);

            // Splitting moves the range start to the beginning of the new right-hand span.
            // FindOffset resolves an offset at the exact end of a span to that span, with
            // CharCursor equal to its length, so the split then leaves an empty span on the right,
            // which becomes the start.
            if (CharCursor > 0) {
                this.SplitNode(StartingSection, SectionCursor, CharCursor);
                SectionCursor++;
                CharCursor = 0;
            }

            // The start position is saved before the end search moves the shared cursors. When
            // HighlightLength is not negative, the end search continues forward from here.
            int StartingLineCursor = LineCursor;
            int StartingSectionCursor = SectionCursor;
            int StartingCharCursor = CharCursor;

            // Look for the end of the section to highlight
            this.FindOffset(HighlightOffset + HighlightLength, ref PageCursor, ref LineCursor, ref SectionCursor, ref CharCursor);

            if (LineCursor < 0 || LineCursor >= this.DisplayDiv.Controls.Count)
                return;

            System.Web.UI.HtmlControls.HtmlGenericControl EndingLine = (System.Web.UI.HtmlControls.HtmlGenericControl)(DisplayDiv.Controls[LineCursor]);

            if (SectionCursor < 0 || SectionCursor >= EndingLine.Controls.Count)
                return;

            System.Web.UI.HtmlControls.HtmlGenericControl EndingSection = (System.Web.UI.HtmlControls.HtmlGenericControl)(EndingLine.Controls[SectionCursor]);

            // After this split the end index points at the first span past the range, so the loops
            // below stop before it.
            if (CharCursor > 0) {
                this.SplitNode(EndingSection, SectionCursor, CharCursor);
                SectionCursor++;
                CharCursor = 0;
            }

            int EndingLineCursor = LineCursor;
            int EndingSectionCursor = SectionCursor;
            int EndingCharCursor = CharCursor;

            if (StartingLineCursor < EndingLineCursor) {
                for (int s = StartingSectionCursor; s < StartingLine.Controls.Count; s++) {
                    System.Web.UI.HtmlControls.HtmlGenericControl CurrentSection = (System.Web.UI.HtmlControls.HtmlGenericControl)(StartingLine.Controls[s]);
                    this.ApplyAnnotation(CurrentSection, ClassName, FontColor, BackColor);
                }

                for (int l = StartingLineCursor + 1; l < EndingLineCursor; l++) {
                    // Only element controls are styled, so the br literals are skipped. A middle
                    // line gets the class and colors on its nobr element as a whole rather than on
                    // each span.
                    if (DisplayDiv.Controls[l].GetType() == typeof(System.Web.UI.HtmlControls.HtmlGenericControl)) {
                        System.Web.UI.HtmlControls.HtmlGenericControl CurrentLine = (System.Web.UI.HtmlControls.HtmlGenericControl)(DisplayDiv.Controls[l]);
                        this.ApplyAnnotation(CurrentLine, ClassName, FontColor, BackColor);
                    }
                }

                for (int s = 0; s < EndingSectionCursor; s++) {
                    System.Web.UI.HtmlControls.HtmlGenericControl CurrentSection = (System.Web.UI.HtmlControls.HtmlGenericControl)(EndingLine.Controls[s]);
                    this.ApplyAnnotation(CurrentSection, ClassName, FontColor, BackColor);
                }
            } else {

                // Same line: style the spans from the start index up to, not including, the end
                // index; equal indexes style nothing.
                for (int s = StartingSectionCursor; s < EndingSectionCursor; s++) {
                    System.Web.UI.HtmlControls.HtmlGenericControl CurrentSection = (System.Web.UI.HtmlControls.HtmlGenericControl)(StartingLine.Controls[s]);
                    this.ApplyAnnotation(CurrentSection, ClassName, FontColor, BackColor);
                }
            }
        }

        /// <summary>
        /// An empty string leaves that setting as it is. A class is appended after any existing
        /// one, so a span in both a search hit and a strikeout ends up with "SearchHighlight
        /// Strike", while colors overwrite earlier ones.
        /// </summary>
        private void ApplyAnnotation(System.Web.UI.HtmlControls.HtmlGenericControl Target, string ClassName, string FontColor, string BackColor) {
            if (ClassName.Length > 0) {
                if (String.IsNullOrEmpty(Target.Attributes["class"])) {
                    Target.Attributes["class"] = ClassName;
                } else {
                    Target.Attributes["class"] = Target.Attributes["class"] + " " + ClassName;
                }
            }

            if (FontColor.Length > 0) {
                Target.Style["color"] = FontColor;
            }

            if (BackColor.Length > 0) {
                Target.Style["background-color"] = BackColor;
            }
        }

        /// <summary>
        /// Cuts ToSplit's text at SplitIndex: the left part stays, and a new span with the right
        /// part is inserted at NodeIndex + 1 in the same parent, so NodeIndex must be ToSplit's
        /// index there. The class, color and background color are copied, reading a color attribute
        /// when set and the style entry otherwise, so earlier styles stay on both halves. Splitting
        /// "hello" at 2 leaves "he" and adds "llo".
        /// </summary>
        private System.Web.UI.HtmlControls.HtmlGenericControl SplitNode(System.Web.UI.HtmlControls.HtmlGenericControl ToSplit, int NodeIndex, int SplitIndex) {
            System.Web.UI.HtmlControls.HtmlGenericControl NewNode = new System.Web.UI.HtmlControls.HtmlGenericControl("span");
            NewNode.InnerText = ToSplit.InnerText.Substring(SplitIndex);
            ToSplit.InnerText = ToSplit.InnerText.Substring(0, SplitIndex);
            ToSplit.Parent.Controls.AddAt(NodeIndex + 1, NewNode);

            NewNode.Attributes["class"] = ToSplit.Attributes["class"];
            string Color = String.IsNullOrEmpty(ToSplit.Attributes["color"]) ? ToSplit.Style["color"] : ToSplit.Attributes["color"];
            string BackColor = String.IsNullOrEmpty(ToSplit.Attributes["background-color"]) ? ToSplit.Style["background-color"] : ToSplit.Attributes["background-color"];
            NewNode.Style["color"] = Color;
            NewNode.Style["background-color"] = BackColor;

            return NewNode;
        }

        /// <summary>
        /// Moves the cursors to TargetOffset by adding span text lengths in document order. A
        /// target before CurrentOffset restarts from the first control; otherwise the walk resumes
        /// at LineIndex and SectionIndex. Literal controls are skipped, and a line whose spans all
        /// end before the target adds their lengths and moves on with SectionIndex reset. On
        /// success CharacterIndex is the position within the span and CurrentOffset equals
        /// TargetOffset; past the last span, LineIndex ends at the control count, which callers
        /// check.
        /// </summary>
        private void FindOffset(int TargetOffset, ref int CurrentOffset, ref int LineIndex, ref int SectionIndex, ref int CharacterIndex) {
            if (CurrentOffset > TargetOffset) {
                LineIndex = 0;
                SectionIndex = 0;
                CharacterIndex = 0;
                CurrentOffset = 0;
            }

            while (LineIndex < this.DisplayDiv.Controls.Count) {
                while (this.DisplayDiv.Controls[LineIndex].GetType() == typeof(System.Web.UI.LiteralControl) && LineIndex < this.DisplayDiv.Controls.Count) {
                    LineIndex++;
                }

                System.Web.UI.HtmlControls.HtmlGenericControl CurrentLine = (System.Web.UI.HtmlControls.HtmlGenericControl)(DisplayDiv.Controls[LineIndex]);

                while (SectionIndex < CurrentLine.Controls.Count) {
                    System.Web.UI.HtmlControls.HtmlGenericControl CurrentSection = (System.Web.UI.HtmlControls.HtmlGenericControl)(CurrentLine.Controls[SectionIndex]);
                    // The <= test picks the earlier span when the target falls exactly on a
                    // boundary: spans "ab" and newline + "cd" with target 2 give SectionIndex 0
                    // and CharacterIndex 2.
                    if (TargetOffset - CurrentOffset <= CurrentSection.InnerText.Length) {
                        CharacterIndex = TargetOffset - CurrentOffset;
                        CurrentOffset += CharacterIndex;
                        break;
                    } else {
                        CurrentOffset += CurrentSection.InnerText.Length;
                        SectionIndex++;
                    }
                }

                if (SectionIndex < CurrentLine.Controls.Count && CurrentOffset == TargetOffset) {
                    break;
                }

                SectionIndex = 0;
                LineIndex++;
            }
        }
    }

    /// <summary>
    /// Builds head HTML: a link to the site stylesheet, followed by a style block whose rules set
    /// background images for the login square, left panel and toolbar from the customization
    /// helper.
    /// </summary>
    public class ThemeHelper {
        public static string GetStyleSheet(string previewKey, CustomizationHelper customizationHelper) {
            string ReturnValue;

            StringBuilder sb = new StringBuilder();

            // A non-empty previewKey is stored on the helper before any image source is read, so
            // all three getters see it; the helper keeps the key after the call.
            if (!string.IsNullOrEmpty(previewKey)) {
                customizationHelper.PreviewKey = previewKey;
            }

            // The site's own stylesheet comes first, so the theme's rules below win over it.
            sb.Append(string.Format("<link href=\"{0}\" type=\"text/css\" rel=\"stylesheet\">", VirtualPathUtility.ToAbsolute("~/styles.css")));
            sb.Append("<style>");

            // The image sources are inserted as given; the doubled braces are format escapes for
            // literal CSS braces.
            sb.Append(string.Format(".LoginSquare {{ background-image: url({0}); }}", customizationHelper.GetLoginBgSrc()));
            sb.Append(string.Format(".LeftPanel, .DocViewerMainTable .LeftPanelContentDiv, .DocViewerMainTable .LeftPanelContentDivMobile {{ background-image: url({0}); }}", customizationHelper.GetLeftPaneBgSrc()));
            sb.Append(string.Format(".DocumentPageToolbar8, .DocumentPageToolbar, .DocumentPageToolbar8Mobile, .DocumentPageToolbarMobile {{ background-image: url({0}); }}", customizationHelper.GetToolbarBgSrc()));

            sb.Append("</style>");

            ReturnValue = sb.ToString();

            return ReturnValue;
        }
    }
}
