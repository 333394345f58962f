/*
 * Renders a submit button together with a client-side validateForm script that stops submission
 * when every field inside a given container is empty. At render time the container's subtree is
 * walked three times. Non-button controls get a value check. The child IDs of each
 * DynamicListInput, and each checkbox or radio input written as literal markup, get a checked
 * check. The first check that passes lets the click go through; otherwise a localized message is
 * shown and the click returns false. The walk uses the RecurseChildren extension defined at the
 * end, which yields a control and then all of its descendants.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text;

namespace WebLinkControls
{
    internal class SubmitSearchButton : System.Web.UI.WebControls.Button
    {
        /// <summary>
        /// Root of the subtree scanned on each render; the script only covers controls that are
        /// inside it when Render runs.
        /// </summary>
        private Control m_container;
        /// <summary>
        /// Supplies the localized text of the alert shown when nothing is filled in.
        /// </summary>
        private Internationalizer m_strings;

        public SubmitSearchButton(Control container, Internationalizer strings)
        {
            m_container = container;
            m_strings = strings;
            // Returning false from this script cancels the postback, so the generated validateForm
            // decides whether the form is submitted.
            OnClientClick = "return validateForm();";
        }

        protected override void Render(System.Web.UI.HtmlTextWriter writer)
        {
            // The script is written right after the button's own markup, so it is only in the page
            // when this button renders.
            base.Render(writer);
            StringBuilder validateForm = new StringBuilder();
            // RecurseChildren yields the container itself first, so its own ClientID is checked
            // too. This button is skipped as a Button, as are HTML inputs of type button in any
            // letter case and the control whose ClientID is OptionList.
            foreach (string id in m_container.RecurseChildren().Where(delegate(Control c)
                                                                      {
                                                                          return !(c is Button) 
                                                                              && !(c is System.Web.UI.HtmlControls.HtmlInputControl && ((System.Web.UI.HtmlControls.HtmlInputControl)c).Type.Equals("button", StringComparison.InvariantCultureIgnoreCase))
                                                                              && !c.ClientID.Equals("OptionList");
                                                                      }).Select(delegate(Control c)
                                                                      {
                                                                          return c.ClientID;
                                                                      }))
            {
                // Each check becomes one early return. For example, id txtName gives if
                // (hasValue(document.getElementById('txtName'))) return true; an ID with no
                // element gives a falsy result and falls through.
                validateForm.Append("if (hasValue(document.getElementById('" + id + "'))) return true;\r\n");
            }
            foreach (DynamicListInput dl in m_container.RecurseChildren().Where(delegate(Control c){ return c is DynamicListInput; }))
            {
                foreach (string cl in dl.ChildIDs)
                {
                    // Every child ID of every DynamicListInput gets its own checked test, so one
                    // ticked child is enough.
                    validateForm.Append("if (hasChecked(document.getElementById('" + cl + "'))) return true;\r\n");
                }
            }
            // Literal inputs have no server control to ask, so their id is parsed out of the
            // markup text.
            foreach (LiteralControl lit in m_container.RecurseChildren().Where(delegate(Control c) { return c is LiteralControl; }))
            {
                string literalStr = lit.Text;
                // StartsWith ignores case but Contains is exact: the text must hold
                // type="checkbox" in lower case with double quotes.
                if (!string.IsNullOrEmpty(literalStr) && literalStr.StartsWith("<input", StringComparison.InvariantCultureIgnoreCase) && literalStr.Contains("type=\"checkbox\""))
                {
                    int idIndex = literalStr.IndexOf("id=\"");
                    if (idIndex != -1)
                    {
                        int idStart = idIndex + "id=\"".Length;
                        int idEnd = literalStr.IndexOf("\"", idStart);
                        if (idEnd != -1)
                        {
                            // For <input type="checkbox" id="cb1">, idIndex is 23, idStart is 27
                            // and idEnd is 30, giving the 3-character id cb1.
                            string id = literalStr.Substring(idStart, idEnd - idStart);
                            if (!string.IsNullOrEmpty(id))
                            {
                                validateForm.Append("if (hasChecked(document.getElementById('" + id + "'))) return true;\r\n");
                            }
                        }
                    }
                }
                // Radio inputs are parsed the same way and use the same hasChecked test.
                if (!string.IsNullOrEmpty(literalStr) && literalStr.StartsWith("<input", StringComparison.InvariantCultureIgnoreCase) && literalStr.Contains("type=\"radio\""))
                {
                    int idIndex = literalStr.IndexOf("id=\"");
                    if (idIndex != -1)
                    {
                        int idStart = idIndex + "id=\"".Length;
                        int idEnd = literalStr.IndexOf("\"", idStart);
                        if (idEnd != -1)
                        {
                            string id = literalStr.Substring(idStart, idEnd - idStart);
                            if (!string.IsNullOrEmpty(id))
                            {
                                validateForm.Append("if (hasChecked(document.getElementById('" + id + "'))) return true;\r\n");
                            }
                        }
                    }
                }
            }
            // Reached only when no check returned true. Single quotes in the localized text are
            // escaped so they cannot end the JavaScript string literal.
            validateForm.Append("alert('" + m_strings.GetString("STR_EMPTY_FORM").Replace("'", "\\'") + "'); return false;");
            // hasValue and hasChecked are declared inside validateForm and catch any error, so a
            // missing or odd element counts as empty instead of stopping the script.
            writer.Write("<script type=\"text/javascript\">\r\n"
                + "            function validateForm(){\r\n"
                + "                function hasValue(c){\r\n"
                + "                    try{\r\n"
                + "                        return c && !!c.value;\r\n"
                + "                    } catch (x) {\r\n"
                + "                        return false;\r\n"
                + "                    }\r\n"
                + "                }\r\n"
                + "                function hasChecked(c){\r\n"
                + "                    try{\r\n"
                + "                        return c && !!c.checked;\r\n"
                + "                    } catch (x) {\r\n"
                + "                        return false;\r\n"
                + "                    }\r\n"
                + "                }\r\n\r\n"
                + "            " + validateForm.ToString() + "\r\n            }\r\n            </script>");
        }    
    }

    internal static class ContainerHelper
    {
        /// <summary>
        /// Walks depth-first in pre-order: a node, then each child's whole subtree in Controls
        /// order. It is lazy, so each foreach in Render walks the tree again.
        /// </summary>
        public static IEnumerable<Control> RecurseChildren(this Control c)
        {
            yield return c;
            foreach (Control child in c.Controls)
                foreach (Control recurseChild in child.RecurseChildren())
                    yield return recurseChild;
        }
    }
}
