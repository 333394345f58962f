/*
 * Renders a button that clears a search form in the browser without posting back. At prerender it
 * walks the container's whole control tree and collects client IDs for every control except
 * button-type inputs and Button controls. It then emits a resetSearchForm script that resets each
 * element by ID. Selects get their options deselected or restored, checkboxes and radios return to
 * their default checked state, and other elements with a value or text type get their resetval or
 * an empty value. After each element, all checkboxes and radios under the CustomSearch element are
 * also reset.
 */
using Obnevio.RepositoryAccess;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.HtmlControls;
namespace WebLinkControls
{
    internal class SearchResetButton : System.Web.UI.WebControls.WebControl
    {
        private System.Web.UI.WebControls.Button clearButton = null;
        private Control m_container;
        private Internationalizer m_strings = new Internationalizer();

        public SearchResetButton(Control container)
        {
            m_container = container;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            m_strings.LoadStrings();
        }

        public string Value
        {
            get
            {
                // Builds the button first so Value works before CreateChildControls would
                // otherwise run.
                EnsureChildControls();
                return clearButton.Text;
            }
            set
            {
                EnsureChildControls();
                clearButton.Text = value;
            }
        }

        /// <summary>
        /// Computed fresh on each read from the current control tree, starting with the container
        /// itself.
        /// </summary>
        private IEnumerable<string> ControlIDs
        {
            get
            {
                var ids = new List<string>();
                RecursiveVisit(m_container, clientId => ids.Add(clientId));
                return ids;
            }
        }

        /// <summary>
        /// Non-input controls such as literals are also collected; the script skips IDs that have
        /// no matching element.
        /// </summary>
        private static bool IsResettable(Control c)
        {
            var input = c as HtmlInputControl;
            if (input != null)
            {
                return input.Type != "button";
            }

            if (c is System.Web.UI.WebControls.Button)
            {
                return false;
            }

            return true;
        }

        private void RecursiveVisit(Control c, Action<string> func)
        {
            if (IsResettable(c))
            {
                func(c.ClientID);
            }

            foreach (Control childControl in c.Controls)
            {
                RecursiveVisit(childControl, func);
            }
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            clearButton = new System.Web.UI.WebControls.Button();
            // Appends with += so any class already on the button is kept.
            clearButton.Attributes["class"] += " btn btn-neutral SearchResetButton";
            this.Controls.Add(clearButton);
            // Returning false stops the browser from submitting the form, so the reset happens
            // only on the client.
            clearButton.OnClientClick = "resetSearchForm(); return false;";
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            var controlJavascripts = new StringBuilder();
            foreach (string clientId in ControlIDs)
            {
                // resetListButtons is emitted once per collected ID, so with no IDs
                // resetSearchForm does nothing.
                controlJavascripts.AppendLine("reset(document.getElementById('" + clientId + "'));");
                controlJavascripts.AppendLine("resetListButtons();");
            }
            // if the page has not been refreshed, existing values (e.g. text) are in defaultSelected
            // If we have a postback, we were altering the defaultSelected in some way
            string childSelectedVal = Page.IsPostBack ? "false" : "!!c.children[i].defaultSelected";

            // The script is added inside this control during each prerender, so resetSearchForm
            // reflects the control tree as it stands at render time.
            Controls.Add(new LiteralControl(@"<script type=""text/javascript"">
function resetSearchForm(){
    function reset(c){
        try{
            if (!c) return;
            if (c.selectedIndex || c.selectedIndex === 0) {
                for (i = 0; i < c.children.length; i++) {
                    c.children[i].selected = " + childSelectedVal + @";
                }
            }
            else if (c.type == 'radio' || c.type == 'checkbox') {
                c.checked = !!c.defaultChecked;
            }
            else if (c.value || c.type == 'text') {
                c.value = c.resetval || c.getAttribute('resetval') || '';
            }
        } catch (x) {
            return;
        }
    }
    // the IDs of the checkboxes and radio buttons have changed...
    function resetListButtons(){
        try{
            var search = document.getElementById('CustomSearch');
            if (!search) return;
            var allInputs = search.getElementsByTagName('input');
            for (i = 0; i < allInputs.length; i++) {
                if (allInputs[i].type == 'radio' || allInputs[i].type == 'checkbox') {
                    allInputs[i].checked = !!allInputs[i].defaultChecked;
                }
            }
        } catch (x) {
            return;
        }
    }
" + controlJavascripts.ToString() + "}\r\n</script>"));
        }
    }
}
