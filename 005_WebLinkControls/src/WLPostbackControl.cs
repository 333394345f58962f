using System;
using System.Web.UI;

namespace WebLinkControls
{
    /// <summary>
    /// An invisible control that receives the postbacks scripted with GetPostBackEventReference and raises Postback
    /// with the event argument.
    /// </summary>
    public class WLPostbackControl : Control, IPostBackEventHandler
    {
        public event EventHandler Postback;

        public void RaisePostBackEvent(string eventArgument)
        {
            if (Postback != null)
            {
                Postback(this, new WLPostbackControlEventArgs(eventArgument));
            }
        }
    }

    public class WLPostbackControlEventArgs : EventArgs
    {
        public readonly string EventArgument;

        public WLPostbackControlEventArgs(string eventArgument)
        {
            EventArgument = eventArgument;
        }
    }
}
