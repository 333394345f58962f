using System.Web.UI.WebControls;

namespace WebLinkControls
{
    public class Wcag
    {
        /// <summary>
        ///     Adds JavaScript functions to ensure that autopostback DropDownLists
        ///     will fire upon use of Enter or keyboard changes (WCAG 2.0 Req. 3.2.2)
        /// </summary>
        /// <param name="dd">The DropDownList to be modified to comply</param>
        public static void Fix(DropDownList dd)
        {
            // The index at focus time is stored so the later handlers can tell whether the
            // selection really changed.
            dd.Attributes["onfocus"] = "this.originalSelectedIndex = this.selectedIndex;";
            // Posts back only when the selection changed. The colons in the name are swapped for
            // '$' to form the postback target name.
            dd.Attributes["onblur"] = "if (this.originalSelectedIndex != this.selectedIndex) __doPostBack(this.name.split(':').join('$'), '');";
            dd.Attributes["onclick"] = "if (this.originalSelectedIndex != this.selectedIndex) __doPostBack(this.name.split(':').join('$'), '');";
            // 13 is Enter. Arrow keys move the selection without posting back; Enter or leaving
            // the list commits the change.
            dd.Attributes["onkeydown"] = "if (event && (event.keyCode || event.charCode) == 13 && this.originalSelectedIndex != this.selectedIndex) __doPostBack(this.name.split(':').join('$'), '');";
        }

        /// <summary>
        ///     Returns the string that should go in the onkeydown attribute for a column list (WCAG 2.0 Technique G202)
        /// </summary>
        public static string GetColumnListKeydownHandler()
        {
            // Up (38) and Down (40) move focus among the checkboxes and stop at either end. With
            // no checkbox focused, Up jumps to the last one and Down to the first.
            return  "if (event && (event.keyCode || event.charCode)) {" +
                        "var keyCode = event.keyCode || event.charCode;" +
                        "switch (keyCode) {" +
                            "case 38:case 40:" +
                                "var checkboxes = $(this).find('input[type=\"checkbox\"]');" +
                                "if (!checkboxes.length) return;" +
                                "var idx = checkboxes.index(checkboxes.filter(':focus'));" +
                                "if (keyCode == 38 && idx == -1) idx = checkboxes.length;" +
                                "var cbToFocus = checkboxes.filter(':eq(' + Math.max(0, Math.min(checkboxes.length - 1, idx + (keyCode == 38? -1 : 1))) + ')');" +
                                "cbToFocus.focus();" +
                                "$('.ColumnSelectChooseCheckbox').removeClass('focus');" +
                                "$($(cbToFocus).parent()).addClass('focus');" +
                                "event.preventDefault();break;" +
                            "default:" +
                                "break;" +
                        "}" +
                    "}";
        }
    }
}
