/*
 * Gives the page-number toolbar a design-time look: a fixed HTML mock-up of previous and next
 * arrows, a "Page 1 of 2" caption, an input box and a Go button, with resizing turned off. Also
 * defines the event arguments that carry the page number chosen when the page changes.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.Design;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;




namespace WebLinkControls
{
   /// <summary>
   /// This class provides a design-time representation of the PageNumberToolbar control.
   /// </summary>
   public sealed class PageNumberToolbarDesigner : System.Web.UI.Design.ControlDesigner
   {
      public override String GetDesignTimeHtml()
      {
         string html = @"<a class=PageNumberToolbarUp href=set style=""padding-left:0px""><img border=0 src=""images/iTBpgPrvG.gif""></a><a class=PageNumberToolbarDown href=set style=""padding-left:0px""><img border=0 src=""images/iTBpgNxt.gif""></a><span class=PageNumberToolbarCaption1>Page </span><input type=text size=1 class=PageNumberToolbarInput value=1 /><span class=PageNumberToolbarCaption2> of </span><span class=PageNumberToolbarCount>2</span><input type=button class=PageNumberToolbarGoButton value=Go />";
         return html;
      }

      public override bool AllowResize
      {
         get
         {
            return false;
         }
      }
   }

   public sealed class ChangePageEventArgs : System.EventArgs
   {
      /// <summary>
      /// The page the user asked to move to, as passed to the constructor.
      /// </summary>
      public System.Int32 NewPageNumber;


      public ChangePageEventArgs(System.Int32 NewPage)
      {
         NewPageNumber = NewPage;
      }
   }
}
