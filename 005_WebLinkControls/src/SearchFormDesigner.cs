using System.ComponentModel.Design;
using System.ComponentModel;
using System.Drawing.Design;
using System.Web.UI.Design;
using System.Web.UI;

namespace WebLinkControls
{
  /// <summary>
  /// Designer support for the Search Form.
  /// </summary>
  public sealed class SearchFormDesigner : ScrollDesigner
  {
    /// <summary>
    /// Returns a string containing the HTML-formatted designer display of the control.
    /// </summary>
    /// <returns>The string representing the HTML-formatted version of the control.</returns>
    public override string GetDesignTimeHtml()
    {
      // The designer casts its component to SearchForm, so it only works when attached to that
      // control.
      SearchForm sf = (SearchForm)Component;

      string html = RenderOpenTag();
      // The customization dropdowns are previewed only when the form allows customization,
      // mirroring the runtime layout.
      if (sf.AllowCustomization)
      {
        html += "<div class=SearchFormCustomizeDiv><select class=SearchFormCustomizeDropDown><option selected>Customize search</option></select><select class=SearchFormCustomizeDropDown><option selected>Records management search</option></select></div>";
      }
      // Static mock markup of the text criterion, wrapped by the scroll designer's open and close
      // tags so the preview keeps the page's scroll container.
      html += "<div><div><div class=SearchFormElementHeader><div class=SearchHeaderText>Text</div></div><br><div class=SearchFormElementCriteria><div><span><a href=set>Basic Text Search</a></span><span><a href=set>Advanced Text Search</a></span></div><span><div>Phrase:<br><input size=20 /></div><div><input type=radio checked /><label>Phrase</label><input type=radio /><label>And</label><input type=radio /><label>Or</label><input type=radio /><label>Not<br></label><input type=radio /><label>Within</label></div></span><hr><div><input type=checkbox /><label>Fuzzy search</label></div></div></div></div>" + RenderCloseTag();

      return html;
    }
  }
}
