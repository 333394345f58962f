/*
 * Lists the note annotations of one page as table rows through the TabularList paging base.
 * SetPage stores the page that GetObjectListing hands back as the listing;
 * GetChildCountFromListing counts its note annotations, InstantiateChild makes one
 * StickyNoteDisplayItem per row, and SetInitialRowValues copies the matching note's text into it.
 * Other annotation kinds are ignored in both the count and the row lookup, so row numbers stay
 * aligned with notes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using Obnevio.RepositoryAccess;
using WebLinkCommon;

namespace WebLinkControls
{
    [
    ToolboxData("<{0}:StickyNoteDisplay runat=server></{0}:StickyNoteDisplay>"),
    Designer(typeof(StickyNoteDisplayDesigner), typeof(IDesigner))
    ]
    public sealed class StickyNoteDisplay : TabularList, IDocumentDisplay
    {
        private Obnevio.RepositoryAccess.DocumentInfo m_SourceDocument;
        private Obnevio.RepositoryAccess.PageInfo m_SourcePage;

        /// <summary>
        /// Fills row ListingIndex (1-based) with the text of the note at that position among the page's note
        /// annotations; other annotation kinds are skipped, matching GetChildCountFromListing.
        /// </summary>
        internal override void SetInitialRowValues(PageableRow ChildRow, object Listing, int ListingIndex)
        {
            base.SetInitialRowValues(ChildRow, Listing, ListingIndex);
            StickyNoteDisplayItem item = (StickyNoteDisplayItem)ChildRow;
            ICollection<AnnotationBase> annotations = ((PageInfo)(Listing)).GetAnnotations();
            // Example: for annotations [note A, highlight, note B] and ListingIndex 2, the
            // highlight is skipped and B matches when noteIndex is 1; an index past the last note
            // leaves the text unset.
            int noteIndex = 0;
            foreach (AnnotationBase annotation in annotations)
            {
                if (annotation is NoteAnnotation)
                {
                    if (noteIndex + 1 == ListingIndex)
                    {
                        item.Text = ((NoteAnnotation)annotation).Text;
                        return;
                    }
                    noteIndex++;
                }
            }
        }

        protected override void StyleDisplayTable(HtmlGenericControl DisplayTable)
        {
            base.StyleDisplayTable(DisplayTable);
            // Replaces the class set by the base so the table uses the sticky-note styles that the
            // designer preview also uses.
            DisplayTable.Attributes["class"] = "StickyNoteDisplayTable";
        }

        internal override PageableRow InstantiateChild()
        {
            StickyNoteDisplayItem childRow = new StickyNoteDisplayItem();
            return childRow;
        }

        protected override object GetObjectListing()
        {
            return m_SourcePage;
        }

        protected override int GetChildCountFromListing(object Listing)
        {
            ICollection<AnnotationBase> annotations = ((PageInfo)(Listing)).GetAnnotations();
            int noteCount = 0;
            foreach (AnnotationBase annotation in annotations)
            {
                if (annotation is NoteAnnotation)
                {
                    noteCount++;
                }
            }
            return noteCount;
        }

        /// <summary>
        /// Nothing is preloaded; each row reads the page's annotation list when its values are set.
        /// </summary>
        protected override void PreloadListingData(object Listing, int Start, int Count)
        {
        }

        protected override void Child_Selected(object sender, EventArgs e)
        {
        }

        public void SetDocument(DocumentInfo SourceDocument, DocumentPageCache SourcePages)
        {
            // Only the document is kept; the page cache argument is not stored, and rows are
            // driven by SetPage.
            m_SourceDocument = SourceDocument;
        }

        public void SetPage(PageInfo SourcePage, int PageNum)
        {
            m_SourcePage = SourcePage;
            // A null page or page number 0 still stores the page but skips loading, so no rows are
            // built until a real page is set.
            if (SourcePage == null || PageNum == 0)
            {
                return;
            }

            LoadAndDisplayChildren();
        }
    }
}
