/*
 * Base control that wraps derived content in a div. When both Height and Width are set and the
 * browser is not reported as Netscape, the div becomes scrollable and its scroll offsets are kept
 * across postbacks. The offsets live in two hidden inputs that post back with the form. An inline
 * script pushes a function onto a list shared by the whole page; that function restores the saved
 * offsets and records new ones on each scroll. The page must call SetWebLinkControlScrolling for
 * the pushed functions to run. Derived classes clear the offsets with ResetScrolling and raise
 * Disconnected through OnDisconnected.
 */
using System;

using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace WebLinkControls
{
    public abstract class ScrollingControl : WebControl, INamingContainer
    {
        #region Controls
        /// <summary>
        /// Created in CreateChildControls, so it is null until child controls exist.
        /// </summary>
        internal HtmlGenericControl DisplayDiv;
        /// <summary>
        /// Both hidden inputs are created only in the scrolling branch and stay null otherwise,
        /// which ResetScrolling checks for.
        /// </summary>
        internal HtmlInputHidden XScrollPosition;
        internal HtmlInputHidden YScrollPosition;
        #endregion

        #region Events
        public delegate void DisconnectedHandler(object sender, EventArgs args);

        public event DisconnectedHandler Disconnected;
        internal virtual void OnDisconnected(EventArgs args)
        {
            if (Disconnected != null)
            {
                Disconnected(this, args);
            }
        }
        #endregion
        /// <summary>
        /// The internal constructor lets only classes in this assembly derive from the control.
        /// </summary>
        internal ScrollingControl()
            : base()
        {
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            DisplayDiv = new HtmlGenericControl("div");
            DisplayDiv.ID = "DisplayDiv";
            this.Controls.Add(DisplayDiv);

            try
            {
                if (!Height.IsEmpty)
                {
                    // Scrolling needs both dimensions, because overflow:auto only clips when the
                    // div has a fixed size.
                    if (!Width.IsEmpty && Page.Request.Browser.Browser != "Netscape")
                    {
                        DisplayDiv.Style["height"] = Height.ToString();
                        DisplayDiv.Style["width"] = Width.ToString();
                        DisplayDiv.Style["overflow"] = "auto";

                        XScrollPosition = new HtmlInputHidden();
                        XScrollPosition.ID = "XScrollPosition";

                        YScrollPosition = new HtmlInputHidden();
                        YScrollPosition.ID = "YScrollPosition";

                        this.Controls.Add(XScrollPosition);
                        this.Controls.Add(YScrollPosition);

                        // Existence checks let several instances on one page share one
                        // WLScrollFuncs list and one runner, and each instance pushes its own
                        // function. A scroll event that fires while the document is still loading
                        // puts back the saved offsets instead of overwriting them. Empty hidden
                        // values, as on the first request, leave the div at its natural position.
                        LiteralControl script = new LiteralControl(
@"<script language=""javascript"">
var WLScrollFuncs;
var SetWebLinkControlScrolling;

if(!WLScrollFuncs)
	WLScrollFuncs = new Array();

if(!SetWebLinkControlScrolling)
{
	SetWebLinkControlScrolling = function() {
		for(var i=0; i < WLScrollFuncs.length; ++i)
		{
			WLScrollFuncs[i]();
		}
		};
}

WLScrollFuncs.push(function() {
	document.getElementById(""" + DisplayDiv.ClientID + @""").onscroll = function() {
		if(!document.readyState || document.readyState == ""complete"")
		{
			document.getElementById(""" + YScrollPosition.ClientID + @""").value = document.getElementById(""" + DisplayDiv.ClientID + @""").scrollTop;
			document.getElementById(""" + XScrollPosition.ClientID + @""").value = document.getElementById(""" + DisplayDiv.ClientID + @""").scrollLeft;
		}
		else
		{
			document.getElementById(""" + DisplayDiv.ClientID + @""").scrollTop = document.getElementById(""" + YScrollPosition.ClientID + @""").value;
			document.getElementById(""" + DisplayDiv.ClientID + @""").scrollLeft = document.getElementById(""" + XScrollPosition.ClientID + @""").value;
		}
		};

	if(document.getElementById(""" + YScrollPosition.ClientID + @""").value.length > 0)
		document.getElementById(""" + DisplayDiv.ClientID + @""").scrollTop = document.getElementById(""" + YScrollPosition.ClientID + @""").value;

	if(document.getElementById(""" + XScrollPosition.ClientID + @""").value.length > 0)
		document.getElementById(""" + DisplayDiv.ClientID + @""").scrollLeft = document.getElementById(""" + XScrollPosition.ClientID + @""").value;
	});
</script>");

                        this.Controls.Add(script);
                    }
                }
            }
            catch (HttpException)
            {
            }
        }

        /// <summary>
        /// Setting both values to "0" scrolls the div back to its top left corner on the next load.
        /// Without scrolling setup both inputs are null and nothing changes.
        /// </summary>
        protected void ResetScrolling()
        {
            if (XScrollPosition != null)
            {
                XScrollPosition.Value = "0";
            }

            if (YScrollPosition != null)
            {
                YScrollPosition.Value = "0";
            }
        }
    }
}
