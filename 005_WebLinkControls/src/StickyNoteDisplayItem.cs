/*
 * Renders one note row: ShowRow builds a table cell holding a header div and the note text split
 * into plain labels and clickable links, and OnPreRender fills the header with a numbered title
 * from the string table. Text is kept in ViewState so the row can be rebuilt on postback.
 */
using System;
using System.Text.RegularExpressions;
using System.Web.UI;
using System.Web.UI.HtmlControls;

namespace WebLinkControls
{
    internal class StickyNoteDisplayItem : PageableRow
    {
        protected HtmlTableCell DisplayCell;
        protected HtmlGenericControl HeaderDiv;
        protected HtmlGenericControl TextDiv;

        internal StickyNoteDisplayItem()
        {
        }

        internal override bool ShowRow()
        {
            // Clearing an existing row lets ShowRow run again without duplicating cells.
            if (DisplayRow != null)
                DisplayRow.Controls.Clear();
            else
                DisplayRow = new HtmlTableRow();

            DisplayCell = new HtmlTableCell();
            HeaderDiv = new HtmlGenericControl("div");
            TextDiv = new HtmlGenericControl("div");

            Controls.Add(DisplayRow);
            DisplayRow.Controls.Add(DisplayCell);
            DisplayCell.Controls.Add(HeaderDiv);
            DisplayCell.Controls.Add(TextDiv);

            HeaderDiv.Attributes["class"] = "StickyNoteDisplayHeader";
            TextDiv.Attributes["class"] = "StickyNoteDisplayText";

            // Matches text starting with http, https, www, ftp:, ftp. or mailto:, each running to
            // the next whitespace; every match is at least four characters long, so the prefix
            // checks below stay in range.
            Regex r = new Regex(@"http(s)?:(\/)(\/)\S+|www\S+|ftp:\S+|ftp\.\S+|mailto:\S+", RegexOptions.IgnoreCase);
            MatchCollection mc = r.Matches(Text);
            int beginning = 0;
            for (int i = 0; i < mc.Count; i++)
            {
                HtmlGenericControl b = new HtmlGenericControl("label");
                // The text between the previous match and this one becomes a label, so plain and
                // linked pieces are added in order; a note reading "see www… now" yields the label
                // "see ", a link, and a final label " now".
                b.InnerText = Text.Substring(beginning, mc[i].Index - beginning);
                b.Attributes["class"] = "StickyNoteDisplayText";
                DisplayCell.Controls.Add(b);

                HtmlAnchor a = new HtmlAnchor();
                a.Attributes["class"] = "StickyNoteDisplayText";
                string url = Text.Substring(mc[i].Index, mc[i].Length);
                // Bare www and ftp. matches get a scheme so the browser does not resolve them as
                // relative paths; the link text keeps the original form.
                if (url.Substring(0, 3).ToUpper() == "WWW")
                {
                    url = "http://" + url;
                }
                else if (url.Substring(0, 4).ToUpper() == "FTP.")
                {
                    url = "ftp://" + url;
                }
                a.HRef = url;
                a.InnerText = Text.Substring(mc[i].Index, mc[i].Length);
                a.Target = "_blank";
                DisplayCell.Controls.Add(a);

                beginning = mc[i].Index + mc[i].Length;
            }
            HtmlGenericControl lastone = new HtmlGenericControl("label");
            lastone.Attributes["class"] = "StickyNoteDisplayText";
            // The tail after the last match, or the whole text when nothing matched, is always
            // added, even when empty.
            lastone.InnerText = Text.Substring(beginning);
            DisplayCell.Controls.Add(lastone);

            return true;
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // Index fills the format string's placeholder, so each header shows the note's number.
            HeaderDiv.InnerText = string.Format(m_strings.GetString("STR_STICKY_NOTE_NUMBER"), Index);
        }

        internal string Text
        {
            get { return (string)ViewState["Text"]; }
            set { ViewState["Text"] = value; }
        }
    }
}
