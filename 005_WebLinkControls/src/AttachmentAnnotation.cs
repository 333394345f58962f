/*
 * Draws an attachment annotation marker as an absolutely positioned div that holds a number div.
 * Its coordinates, image size, rotation, scale, index and tooltip text are kept in ViewState.
 * ShowAttachment builds the divs on its first call and then sets their position, tooltip and
 * number. LoadViewState calls it again after a postback, so the marker is rebuilt from the saved
 * values.
 */
using System;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WebLinkCommon;

namespace WebLinkControls
{
    /// <summary>
    /// Control Class for a Attachment Annotation
    /// </summary>
    internal class AttachmentAnnotation : WebControl, INamingContainer
    {
        /// <summary>
        /// The div to display the the Attachment
        /// </summary>
        HtmlGenericControl DisplayDiv;

        /// <summary>
        /// The div to display the annotation number
        /// </summary>
        HtmlGenericControl NumberDiv;

        /// <summary>
        /// Constructor of AttachmentAnnotation
        /// </summary>
        internal AttachmentAnnotation()
        {
        }

        #region Internal Properties
        /// <summary>
        /// Each getter unboxes ViewState straight to int, so reading a property that was never set
        /// throws; set all of them before ShowAttachment runs.
        /// </summary>
        internal int ImageWidth
        {
            set { this.ViewState["ImageWidth"] = value; }
            get { return ((int)this.ViewState["ImageWidth"]); }
        }
        internal int ImageHeight
        {
            set { this.ViewState["ImageHeight"] = value; }
            get { return ((int)this.ViewState["ImageHeight"]); }
        }
        internal string Text
        {
            set { this.ViewState["Text"] = value; }
            get { return ((string)this.ViewState["Text"]); }
        }
        internal int XPosition
        {
            set { this.ViewState["XPosition"] = value; }
            get { return ((int)this.ViewState["XPosition"]); }
        }
        internal int YPosition
        {
            set { this.ViewState["YPosition"] = value; }
            get { return ((int)this.ViewState["YPosition"]); }
        }
        internal int Index
        {
            set { this.ViewState["Index"] = value; }
            get { return ((int)this.ViewState["Index"]); }
        }
        internal int Scale
        {
            set { this.ViewState["Scale"] = value; }
            get { return ((int)this.ViewState["Scale"]); }
        }
        internal int Rotation
        {
            set { this.ViewState["Rotation"] = value; }
            get { return ((int)this.ViewState["Rotation"]); }
        }
        #endregion

        #region Internal Methods
        /// <summary>
        /// Show the Attachment on the View in the correct position
        /// </summary>
        internal void ShowAttachment()
        {
            //create the controls if they dont exist
            if (DisplayDiv == null)
            {
                DisplayDiv = new HtmlGenericControl("div");
                DisplayDiv.Style["position"] = "absolute";
                DisplayDiv.Attributes["class"] = "AttachmentAnnotation";
                Controls.Add(DisplayDiv);
                NumberDiv = new HtmlGenericControl("div");
                NumberDiv.ID = "NumberDiv";
                NumberDiv.Attributes["class"] = "AttachmentNumber";
                DisplayDiv.Controls.Add(NumberDiv);
            }

            int PrimaryLeft;
            int PrimaryTop;

            // Maps the stored X/Y into unscaled left/top for the rotated image. For example, with
            // ImageWidth 1000, ImageHeight 800, X 100, Y 200 and rotation 90, left is 800-200=600
            // and top is 100; 0 and any other value leave X/Y as they are.
            int LocalRot = Rotation;
            switch (LocalRot)
            {
                case 90:
                    PrimaryLeft = ImageHeight - YPosition;
                    PrimaryTop = XPosition;
                    break;
                case 180:
                    PrimaryLeft = ImageWidth - XPosition;
                    PrimaryTop = ImageHeight - YPosition;
                    break;
                case 270:
                    PrimaryLeft = YPosition;
                    PrimaryTop = ImageWidth - XPosition;
                    break;
                default:
                    PrimaryLeft = XPosition;
                    PrimaryTop = YPosition;
                    break;
            }

            // Scale is in hundredths of a percent and uses integer division, so 10000 is 1:1; with
            // left 600 and Scale 5000 the div is placed at 600*5000/10000 = 300px.
            DisplayDiv.Style["left"] = Convert.ToString(PrimaryLeft * Scale / 10000) + "px";
            DisplayDiv.Style["top"] = Convert.ToString(PrimaryTop * Scale / 10000) + "px";
            DisplayDiv.Attributes["title"] = Text;
            // The unscaled rotated coordinates are kept as attributes, while only left/top carry
            // the scaled pixel values.
            DisplayDiv.Attributes["DisplayX"] = PrimaryLeft.ToString();
            DisplayDiv.Attributes["DisplayY"] = PrimaryTop.ToString();
            NumberDiv.InnerText = Index.ToString();
        }
        #endregion

        #region Protected Overriden method
        /// <summary>
        /// After a postback the div fields start as null, so calling ShowAttachment once the base
        /// has restored the properties recreates the child divs from the saved values.
        /// </summary>
        protected override void LoadViewState(object savedState)
        {
            base.LoadViewState(savedState);
            ShowAttachment();
        }
        #endregion
    }

}
