/*
 * Provides a pager of page thumbnails for a document, plus its design-time previews and the event
 * arguments for a clicked thumbnail. ThumbDisplay creates a fixed set of Thumbnail controls once,
 * sized by ThumbCount, and on each pre-render points them at consecutive pages starting at
 * FirstThumbIndex. The previous, next and go buttons and SetPage only change FirstThumbIndex,
 * which view state carries between requests. A click on a thumbnail is passed on as ClickedThumb
 * with that thumbnail's page number. The two designers produce static HTML that mimics the runtime
 * layout with sample images.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Xml.Serialization;
using Util;

using Obnevio.RepositoryAccess;
using Obnevio.DocumentServices;
using WLConfigUtility;
using WebLinkCommon;

namespace WebLinkControls {
    /// <summary>
    /// ThumbDisplay's form designer.
    /// </summary>
    public sealed class ThumbDisplayDesigner : ScrollDesigner {

        /// <summary>
        /// Returns one sample thumbnail block numbered Index + 1, so the preview counts from 1 like
        /// the runtime page numbers.
        /// </summary>
        private string RenderThumb(int Index) {
            string ReturnValue;
            int PageNumber = Index + 1;

            ReturnValue = "<div><a href=set><img src=\"images/Sample1_Thumbnail.png\" class=ThumbDisplayImage /></a><span class=ThumbDisplayPageNumber>" + PageNumber.ToString() + "</span></div>";

            return ReturnValue;
        }

        /// <summary>
        /// Lays out the preview in the runtime order: jump panel, an inactive previous link,
        /// ThumbCount sample thumbnails, then an active next link. The labels are fixed English
        /// text rather than localized strings.
        /// </summary>
        private string RenderBody() {
            string ReturnValue;
            ThumbDisplay Target = (ThumbDisplay)this.Component;

            ReturnValue = "<div class=ThumbDisplayJumpPanel><div class=ThumbDisplayJumpLabel>Jump to thumbnail<input type=text class=ThumbDisplayTargetBox size=1/><input type=button class=ThumbDisplayGoButton value=Go></div></div><a class=ThumbDisplayPrevLink ThumbDisplayLinkInactive disabled>&lt; previous set</a><div class=ThumbDisplayThumbPanel>";
            for (int i = 0; i < Target.ThumbCount; i++) {
                ReturnValue += this.RenderThumb(i);
            }

            ReturnValue += "</div><a class=ThumbDisplayNextLink ThumbDisplayLinkActive>next set &gt;</a>";
            return ReturnValue;
        }

        /// <summary>
        /// Wraps the preview in a scrolling div with the control's width only when a width is set;
        /// without one, the style attribute is empty.
        /// </summary>
        public override string GetDesignTimeHtml() {
            WebControl Target = (WebControl)this.Component;
            string ReturnValue;
            ReturnValue = "<div style=\"";

            if (!Target.Width.IsEmpty) {
                ReturnValue += "overflow:auto;width:" + Target.Width.ToString() + "px;";
            }

            ReturnValue += "\">";

            ReturnValue += this.RenderBody() + "</div>";
            return ReturnValue;
        }

    }

    /// <summary>
    /// Carries the page number of the thumbnail that raised Selected to ClickedThumb handlers.
    /// </summary>
    public sealed class ClickedThumbEventArgs : EventArgs {
        public int ClickedPageNumber;

        public ClickedThumbEventArgs(int PageNumber) {
            this.ClickedPageNumber = PageNumber;
        }
    }

    /// <summary>
    /// Control that renders a collection of small page images.
    /// </summary>
    [ToolboxData("<{0}:ThumbDisplay runat=server></{0}:ThumbDisplay>")]
    [Designer(typeof(ThumbDisplayDesigner), typeof(IDesigner))]
    public sealed class ThumbDisplay : DocumentDisplay {

        public delegate void ClickedThumbHandler(object sender, ClickedThumbEventArgs args);

        private Internationalizer m_strings;

        /// <summary>
        /// Child controls created in CreateChildControls and used by OnLoad, OnPreRender and the
        /// click handlers, which depend on EnsureChildControls having run.
        /// </summary>
        private LiteralControl JumpText;
        private HtmlInputText TargetPageBox;
        private HtmlInputButton GoButton;
        private HtmlGenericControl ChangeSetPanel;
        private HtmlAnchor PrevButton;
        private HtmlAnchor NextButton;
        private HtmlGenericControl ThumbPanel;
        /// <summary>
        /// The Thumbnail controls in the order they appear in ThumbPanel; index i shows page
        /// FirstThumbIndex + i.
        /// </summary>
        private ArrayList Thumbnails;

        private HtmlGenericControl Clearer;

        /// <summary>
        /// Class constructor.
        /// </summary>
        public ThumbDisplay()
            : base() {
            // Created here, but its strings are only loaded in OnLoad before they are read.
            m_strings = new Internationalizer();
        }

        /// <summary>
        /// Adds the children under the display div in this order: jump panel, previous/next panel,
        /// a clearer div and the thumbnail panel. The number of Thumbnail controls is fixed here
        /// from ThumbCount. A later change to ThumbCount changes the paging arithmetic but not how
        /// many thumbnails exist until the children are recreated.
        /// </summary>
        protected override void CreateChildControls() {
            base.CreateChildControls();

            HtmlGenericControl JumpControl = new HtmlGenericControl("div");
            JumpControl.Attributes["class"] = "ThumbDisplayJumpPanel";

            this.PrevButton = new HtmlAnchor();
            this.PrevButton.Attributes["class"] = "ThumbDisplayPrevLink";
            this.PrevButton.ServerClick += new EventHandler(this.PrevButton_ServerClick);

            this.NextButton = new HtmlAnchor();
            this.NextButton.Attributes["class"] = "ThumbDisplayNextLink";
            this.NextButton.ServerClick += new EventHandler(this.NextButton_ServerClick);

            this.ChangeSetPanel = new HtmlGenericControl("div");

            this.ChangeSetPanel.Controls.Add(this.PrevButton);
            this.ChangeSetPanel.Controls.Add(this.NextButton);

            this.Clearer = new HtmlGenericControl("div");
            this.Clearer.Attributes["class"] = "clearer";

            this.ThumbPanel = new HtmlGenericControl("div");
            this.ThumbPanel.Attributes["class"] = "ThumbDisplayThumbPanel";

            this.DisplayDiv.Controls.Add(JumpControl);
            this.DisplayDiv.Controls.Add(this.ChangeSetPanel);
            this.DisplayDiv.Controls.Add(this.Clearer);
            this.DisplayDiv.Controls.Add(this.ThumbPanel);

            // Create each element of the jump text panel
            HtmlGenericControl PanelWrapper = new HtmlGenericControl("div");
            PanelWrapper.Attributes["class"] = "ThumbDisplayJumpLabel";

            this.JumpText = new LiteralControl();

            this.TargetPageBox = new HtmlInputText();
            this.TargetPageBox.Attributes["class"] = "ThumbDisplayTargetBox";
            this.TargetPageBox.Size = 1;

            this.GoButton = new HtmlInputButton();
            this.GoButton.Attributes["class"] = "ThumbDisplayGoButton";
            this.GoButton.ServerClick += new EventHandler(this.GoButton_ServerClick);

            // Append them into the jump text panel
            JumpControl.Controls.Add(PanelWrapper);
            PanelWrapper.Controls.Add(this.JumpText);
            PanelWrapper.Controls.Add(this.TargetPageBox);
            PanelWrapper.Controls.Add(this.GoButton);

            

            this.Thumbnails = new ArrayList();

            // Create the thumbnail images
            for (int i = 0; i < this.ThumbCount; i++) {
                // Each thumbnail's Selected event goes through NextThumb_Selected, so the control
                // raises a single ClickedThumb event.
                Thumbnail NextThumb = new Thumbnail(i);
                NextThumb.Selected += new System.EventHandler(this.NextThumb_Selected);

                this.ThumbPanel.Controls.Add(NextThumb);
                this.Thumbnails.Add(NextThumb);
            }
        }

		/// <summary>
		/// Localized labels are applied on every load; EnsureChildControls makes sure the label
		/// controls exist before they are filled.
		/// </summary>
		protected override void OnLoad(System.EventArgs e) {
            base.OnLoad(e);

            m_strings.LoadStrings();

			this.EnsureChildControls();
            JumpText.Text = m_strings.GetString("STR_JUMP_TO_THUMBNAIL");
            GoButton.Value = m_strings.GetString("STR_GO");
            PrevButton.InnerText = m_strings.GetString("STR_PREVIOUS_SET");
            NextButton.InnerText = m_strings.GetString("STR_NEXT_SET");
        }

        /// <summary>
        /// Runs after the postback click handlers have moved FirstThumbIndex, so the thumbnails and
        /// buttons reflect the final window.
        /// </summary>
        protected override void OnPreRender(System.EventArgs e) {
            base.OnPreRender(e);

            try {
                // Update the source of each of the thumbnails
                WebLinkCommon.DocumentPageCache PageCache = m_DocMgr.DocumentPages;
                int CurrentPage = this.PageNumber;

                for (int i = 0; i < Thumbnails.Count; i++) {
                    Thumbnail NextThumb = (Thumbnail)Thumbnails[i];
                    // With FirstThumbIndex 5 and ThumbCount 4, the thumbnails show pages 5, 6, 7
                    // and 8.
                    NextThumb.PageNumber = i + this.FirstThumbIndex;
                    NextThumb.ShowImage(PageCache);

                    // The selected state is only updated for thumbnails whose page exists in the
                    // cache; thumbnails past the last page are left as they are.
                    if (PageCache != null && PageCache.GetPageCount() > 0 && NextThumb.PageNumber <= PageCache.GetPageCount()) {
                        if (NextThumb.PageNumber == CurrentPage) {
                            NextThumb.selectedImage(true);
                        } else {
                            NextThumb.selectedImage(false);
                        }
                    }

                }

                // Besides Disabled, an onclick returning false is set so that clicking the
                // inactive link does nothing; the active case removes it again.
                if (FirstThumbIndex <= 1) {
                    this.PrevButton.Disabled = true;
                    this.PrevButton.Attributes["class"] = "ThumbDisplayPrevLink ThumbDisplayLinkInactive";
					this.PrevButton.Attributes["onclick"] = "return false;";
				} else {
                    this.PrevButton.Disabled = false;
                    this.PrevButton.Attributes["class"] = "ThumbDisplayPrevLink ThumbDisplayLinkActive";
					this.PrevButton.Attributes.Remove("onclick");
				}

                // Next is inactive once the window reaches the last page: FirstThumbIndex 5 with 4
                // thumbnails and 8 pages gives 9 > 8, true; with 9 pages, 9 > 9 is false, so next
                // stays active. A missing cache also disables it.
                if (PageCache == null || this.FirstThumbIndex + this.ThumbCount > PageCache.GetPageCount()) {
                    this.NextButton.Disabled = true;
                    this.NextButton.Attributes["class"] = "ThumbDisplayNextLink ThumbDisplayLinkInactive";
					this.NextButton.Attributes["onclick"] = "return false;";
				} else {
                    this.NextButton.Disabled = false;
                    this.NextButton.Attributes["class"] = "ThumbDisplayNextLink ThumbDisplayLinkActive";
					this.NextButton.Attributes.Remove("onclick");
				}
            } catch (ObnevioRepositoryException ex) {
                // Errors are shown as a browser alert built from the escaped message and are also
                // logged; a disconnected session additionally raises the Disconnected event.
                if (LFError.IsDisconnected(ex)) {
                    OnDisconnected(new EventArgs());
                }
                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + ex.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(ex, WLLogLevel.Error);
            } catch (Exception ex) {
                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + ex.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(ex, WLLogLevel.Error);
            }
        }

        // Get or set which thumbnail id is first
        [DefaultValue(1)]
        public int FirstThumbIndex {
            // The 1-based page number of the first thumbnail, kept in view state so paging
            // survives postbacks; it reads 1 until set.
            get {
                if (this.ViewState["FirstThumbIndex"] == null) {
                    return 1;
                } else {
                    return (int)this.ViewState["FirstThumbIndex"];
                }
            }
            set {
                this.ViewState["FirstThumbIndex"] = value;
            }
        }

        [Category("Appearance"), DefaultValue(4)]
        public int ThumbCount {
            // Number of thumbnails, kept in view state and 4 until set.
            get {
                if (this.ViewState["ThumbCount"] == null) {
                    return 4;
                } else {
                    return (int)this.ViewState["ThumbCount"];
                }
            }

            set {
                this.ViewState["ThumbCount"] = value;
            }
        }

        public event ClickedThumbHandler ClickedThumb;

        private void OnClickedThumb(ClickedThumbEventArgs args) {
            if (this.ClickedThumb != null) {
                this.ClickedThumb(this, args);
            }
        }

        /// <summary>
        /// Moves back one full set, never below page 1: FirstThumbIndex 3 with 4 thumbnails gives
        /// max(-1, 1) = 1.
        /// </summary>
        private void PrevButton_ServerClick(object sender, EventArgs e) {
            this.FirstThumbIndex = Math.Max(this.FirstThumbIndex - this.ThumbCount, 1);
        }

        /// <summary>
        /// Moves forward one set, but no further than the start of the last full set and never
        /// below 1. First 5, 4 thumbnails and 10 pages give min(9, 7) = 7, showing pages 7 to 10.
        /// With 2 pages, min(5, -1) is -1, and the outer max makes it 1.
        /// </summary>
        private void NextButton_ServerClick(object sender, EventArgs e) {
            this.FirstThumbIndex = Math.Max(1, Math.Min(this.FirstThumbIndex + this.ThumbCount, m_DocMgr.DocumentInfo.PageCount - this.ThumbCount + 1));
        }

        /// <summary>
        /// Makes the typed page the first thumbnail, clamped to 1 through PageCount. Text that
        /// Convert.ToInt32 cannot parse throws, and the catch puts the current first index back in
        /// the box. A clamped value is also written back, so typing 50 in a 12-page document leaves
        /// 12 in the box.
        /// </summary>
        private void GoButton_ServerClick(object sender, EventArgs e) {
            try {
                // With no pages the clamp would give 0, so the box is cleared and the window is
                // left as it is.
                if (m_DocMgr.DocumentInfo.PageCount == 0) {
                    this.TargetPageBox.Value = "";
                    return;
                }

                int TargetPageNumber = Convert.ToInt32(this.TargetPageBox.Value);

                this.FirstThumbIndex = Math.Min(Math.Max(TargetPageNumber, 1), m_DocMgr.DocumentInfo.PageCount);

                if (TargetPageNumber != this.FirstThumbIndex) {
                    this.TargetPageBox.Value = this.FirstThumbIndex.ToString();
                }
            } catch {
                this.TargetPageBox.Value = this.FirstThumbIndex.ToString();
            }
        }

        /// <summary>
        /// Forwards the page number of the thumbnail that raised Selected.
        /// </summary>
        private void NextThumb_Selected(object sender, EventArgs e) {
            Thumbnail SelectedThumb = (Thumbnail)sender;

            //fire off event - the appropriate handler will handle the logic
            this.OnClickedThumb(new ClickedThumbEventArgs(SelectedThumb.PageNumber));
        }

        /// <summary>
        /// Keeps the current page visible. When PageNumber falls outside the window from
        /// FirstThumbIndex up to FirstThumbIndex + Thumbnails.Count, the window moves to start at
        /// that page, clamped to 1 through PageCount. With FirstThumbIndex 1, 4 thumbnails and page
        /// 6, the window becomes pages 6 to 9; page 3 leaves it unchanged.
        /// </summary>
        public override void SetPage(PageInfo SourcePage, int PageNumber) {
            base.SetPage(SourcePage, PageNumber);

            try {
                // Needed before Thumbnails.Count is read, since the list is only created along
                // with the children.
                this.EnsureChildControls();

                // A null page or page 0 leaves the window where it is, after the base call.
                if (SourcePage == null || PageNumber == 0)
                    return;

                if (PageNumber < this.FirstThumbIndex || PageNumber >= this.FirstThumbIndex + this.Thumbnails.Count) {
                    this.FirstThumbIndex = Math.Min(Math.Max(PageNumber, 1), m_DocMgr.DocumentInfo.PageCount);
                }
            } catch (ObnevioRepositoryException ex) {
                if (LFError.IsDisconnected(ex)) {
                    OnDisconnected(new EventArgs());
                }
                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + ex.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(ex, WLLogLevel.Error);
            } catch (Exception ex) {
                this.Controls.Add(new LiteralControl("<script language=javascript>alert('" + ex.Message.JSEscape() + "');</script>"));
                Logger.WriteLogEntry(ex, WLLogLevel.Error);
            }
        }
    }

    /// <summary>
    /// Produces the same design-time preview as ThumbDisplayDesigner, except that the next link
    /// carries the ThumbDisplayLinkActive8 class. It also reads ThumbCount by casting the component
    /// to ThumbDisplay.
    /// </summary>
    public sealed class ThumbDisplay8Designer : ScrollDesigner {

        private string RenderThumb(int Index) {
            string ReturnValue;
            int PageNumber = Index + 1;

            ReturnValue = "<div><a href=set><img src=\"images/Sample1_Thumbnail.png\" class=ThumbDisplayImage /></a><span class=ThumbDisplayPageNumber>" + PageNumber.ToString() + "</span></div>";

            return ReturnValue;
        }

        private string RenderBody() {
            string ReturnValue;
            ThumbDisplay Target = (ThumbDisplay)this.Component;

            ReturnValue = "<div class=ThumbDisplayJumpPanel><div class=ThumbDisplayJumpLabel>Jump to thumbnail<input type=text class=ThumbDisplayTargetBox size=1/><input type=button class=ThumbDisplayGoButton value=Go></div></div><a class=ThumbDisplayPrevLink ThumbDisplayLinkInactive disabled>&lt; previous set</a><div class=ThumbDisplayThumbPanel>";
            for (int i = 0; i < Target.ThumbCount; i++) {
                ReturnValue += this.RenderThumb(i);
            }

            ReturnValue += "</div><a class=ThumbDisplayNextLink ThumbDisplayLinkActive8>next set &gt;</a>";
            return ReturnValue;
        }

        public override string GetDesignTimeHtml() {
            WebControl Target = (WebControl)this.Component;
            string ReturnValue;
            ReturnValue = "<div style=\"";

            if (!Target.Width.IsEmpty) {
                ReturnValue += "overflow:auto;width:" + Target.Width.ToString() + "px;";
            }

            ReturnValue += "\">";

            ReturnValue += this.RenderBody() + "</div>";
            return ReturnValue;
        }

    }
}
