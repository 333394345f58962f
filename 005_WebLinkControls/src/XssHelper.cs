using System.Web.UI.WebControls;

namespace WebLinkControls
{
    /// <summary>
    /// Keeps a checkbox's value (a column key, a tag or location name) in the input's value attribute, which ASP.NET
    /// encodes when it renders and keeps in view state, instead of in markup built by hand.
    /// </summary>
    public static class XssHelper
    {
        public static void SetCheckBoxValue(CheckBox checkBox, string value)
        {
            checkBox.InputAttributes["value"] = value;
        }

        public static string GetCheckBoxValue(CheckBox checkBox)
        {
            return checkBox.InputAttributes["value"] ?? "";
        }
    }
}
