using System;
using System.ComponentModel;
using System.Xml.XPath;
using System.Web;
using System.Web.UI;
using System.Web.SessionState;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Obnevio.RepositoryAccess;
using Transformation;
using WLConfigUtility;
using WebLinkCommon;
using Util;

namespace WebLinkControls
{
    /// <summary>
    /// A design-time class that shows sample tags for the tag display control.
    /// </summary>
    public sealed class TagDisplayDesigner : ScrollDesigner
    {
        /// <summary>
        /// Gets the HTML that depicts the control in the designer environment.
        /// </summary>
        /// <returns></returns>
        public override string GetDesignTimeHtml()
        {
            string HTML = "<div class=TagDisplaySecurity style=\"padding-left:0px\"><img src=images/iTagSecurity.png style=\"margin-right:4px;\">Confidential</div>"
                        + "<div class=TagDisplayInformational style=\"padding-left:0px\"><img src=images/iTagInfo.png style=\"margin-right:4px;\">Public</div>"
                        + "<div class=TagDisplaySecurity style=\"padding-left:0px\"><img src=images/iTagSecurity.png style=\"margin-right:4px;\">Restricted</div>";
            // Sample tags are wrapped in the scroll container's tags, the same as the live
            // control.
            return RenderOpenTag() + HTML + RenderCloseTag();
        }
    }

    /// <summary>
    /// A control that displays the tags that are assigned to a Obnevio document.
    /// </summary>
#region version
    [ToolboxData("<{0}:TagDisplay runat=server></{0}:TagDisplay>")]
    [Designer(typeof(TagDisplayDesigner))]
#endregion
    public sealed class TagDisplay : DocumentDisplay
    {
        public TagDisplay()
            : base()
        { }

        //-------DOCUMENT FUNCTIONALITY AND IMAGE CHANGING FUNCTIONS-----------
        /// <summary>
        /// Sets the document that this display should use by giving the Obnevio DocumentInfo class.
        /// This must be
        /// called before the control is abled to render.
        /// </summary>
        /// <param name="SourceDocument"></param>
        /// <param name="SourcePages"></param>
        public override void SetDocument(DocumentInfo SourceDocument, DocumentPageCache SourcePages)
        {
            try
            {
                // The base class is set first so that Connection is available for the tag lookups
                // below.
                base.SetDocument(SourceDocument, SourcePages);

                // The child controls must exist before DisplayDiv is cleared and filled.
                EnsureChildControls();
                
                //Remove all the controls we are ready to draw on
                DisplayDiv.Controls.Clear();

                EntryTagCollection tags = SourceDocument.GetAssignedTags();
                // The count is kept in view state so that the same number of placeholder divs can
                // be rebuilt on postback.
                TagCount = tags.Count;

                //Add an item for each tag assigned to the document
                foreach (EntryTag Tag in tags)
                {
                    //FOR EACH TAG ASSIGNED TO THE DOCUMENT:
                    //1. Get the name (for displaying below).
                    TagInfo TagInfo = Obnevio.RepositoryAccess.Tag.GetInfo(Tag.TagId, Connection.Session);

                    //2. Add the tag to the display
                    AddTag(TagInfo.Name, Tag.IsSecure);
                }

            }
            catch (ObnevioRepositoryException err)
            {
                if (LFError.IsDisconnected(err))
                    OnDisconnected(new EventArgs());

                // Errors are shown as a browser alert and logged, not thrown, so the page still
                // renders. The message is escaped for the script string.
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
        /// A null or empty name gives an empty div with no class. This is how the postback
        /// placeholders are built.
        /// </summary>
        private void AddTag(string TagName, bool Security)
        {
            HtmlGenericControl Tag = new HtmlGenericControl("div");
            DisplayDiv.Controls.Add(Tag);

            //Set the tag text and the icon class for the tag type
            if (!string.IsNullOrEmpty(TagName))
            {
                Tag.InnerText = TagName;
                Tag.Attributes["class"] = Security ? "WLIcon16 TagDisplaySecurity" : "WLIcon16 TagDisplayInformational";
            }
        }

        /// <summary>
        /// Loads the custom ViewState data of the page from a previous roundtrip.
        /// </summary>
        /// <param name="savedState">The previously saved ViewState.</param>
        protected override void LoadViewState(object savedState)
        {
            base.LoadViewState(savedState);

            EnsureChildControls();

            // Recreates one empty div per tag, so the control tree has the same shape as in the
            // earlier request for view state to bind to.
            for (int i = 0; i < TagCount; i++)
            {
                AddTag(null, false);
            }
        }

        /// <summary>
        /// The number of tags on the document.
        /// </summary>
        private int TagCount
        {
            get
            {
                // Gives 0 when nothing was stored, such as on the first request or before
                // SetDocument has run.
                return ViewState["TagCount"] == null ? 0 : (int)ViewState["TagCount"];
            }

            set
            {
                ViewState["TagCount"] = value;
            }
        }
    }
}
