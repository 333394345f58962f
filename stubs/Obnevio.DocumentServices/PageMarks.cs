// Stand-in for the document export SDK: what is drawn over a page (annotations, redactions, search hits), in page pixels.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Common;

namespace Obnevio.DocumentServices
{
    internal enum MarkKind
    {
        Blackout,
        Fill,
        Outline,
        Underline,
        Strikeout,
        Box,
        Icon
    }

    /// <summary>
    /// One shape to draw on a page, and the text a PDF note carries for it.
    /// </summary>
    internal class PageMark
    {
        public MarkKind Kind;
        public Rectangle Rect;
        public Color Color;
        public string Text;
        public string NoteTitle;
    }

    internal static class PageMarks
    {
        private const int IconSize = 24;

        /// <summary>
        /// The shapes for a page: redactions when they are blacked out, annotations (less the
        /// excluded types) when they are included, and search hits.
        /// </summary>
        public static List<PageMark> Collect(PageInfo page, bool includeAnnotations, bool blackoutRedactions,
            ICollection<AnnotationType> excluded, IEnumerable<SearchHitMark> hits)
        {
            List<PageMark> marks = new List<PageMark>();
            List<WordLocationInfo> words = null;
            Func<List<WordLocationInfo>> getWords = () => words ?? (words = page.HasText ? page.GetWordLocations() : new List<WordLocationInfo>());

            foreach (AnnotationBase ann in page.GetAnnotations())
            {
                bool redaction = ann.AnnotationType == AnnotationType.Redaction;
                if (redaction && blackoutRedactions)
                {
                    foreach (Rectangle r in AnnotationRects(ann, getWords))
                    {
                        marks.Add(new PageMark { Kind = MarkKind.Blackout, Rect = r, Color = Color.Black });
                    }
                    continue;
                }
                if (!includeAnnotations || (excluded != null && excluded.Contains(ann.AnnotationType)))
                {
                    continue;
                }

                Color color = ToColor(ann.Color);
                string text = ann.Comment;
                MarkKind kind;
                switch (ann.AnnotationType)
                {
                    case AnnotationType.Highlight:
                    case AnnotationType.HighlightReason:
                        kind = MarkKind.Fill;
                        break;
                    case AnnotationType.Redaction:
                        kind = MarkKind.Outline;
                        color = Color.Black;
                        break;
                    case AnnotationType.Underline:
                        kind = MarkKind.Underline;
                        break;
                    case AnnotationType.Strikeout:
                        kind = MarkKind.Strikeout;
                        break;
                    case AnnotationType.TextBox:
                    case AnnotationType.Callout:
                        kind = MarkKind.Box;
                        text = JoinText(((TextBoxAnnotation)ann).Text, ann.Comment);
                        break;
                    case AnnotationType.StickyNote:
                        kind = MarkKind.Icon;
                        text = JoinText(((NoteAnnotation)ann).Text, ann.Comment);
                        break;
                    case AnnotationType.Attachment:
                        kind = MarkKind.Icon;
                        text = JoinText(((AttachmentAnnotation)ann).FileName, ann.Comment);
                        break;
                    default:
                        kind = MarkKind.Outline;
                        break;
                }

                bool first = true;
                foreach (Rectangle r in AnnotationRects(ann, getWords))
                {
                    // The note text goes with the first shape only.
                    marks.Add(new PageMark
                    {
                        Kind = kind,
                        Rect = r,
                        Color = color,
                        Text = first ? text : null,
                        NoteTitle = ann.AnnotationType.ToString()
                    });
                    first = false;
                }
            }

            if (hits != null)
            {
                foreach (SearchHitMark hit in hits.Where(h => h.PageNumber == page.PageNumber))
                {
                    foreach (Rectangle r in WordRects(getWords(), hit.Start, hit.Start + hit.Length - 1))
                    {
                        marks.Add(new PageMark { Kind = MarkKind.Fill, Rect = r, Color = hit.Color });
                    }
                }
            }
            return marks;
        }

        /// <summary>
        /// A text annotation covers the words of its character range; others their rectangle, or an
        /// icon at their position when they have no size.
        /// </summary>
        private static IEnumerable<Rectangle> AnnotationRects(AnnotationBase ann, Func<List<WordLocationInfo>> getWords)
        {
            TextAnnotation textAnn = ann as TextAnnotation;
            if (textAnn != null)
            {
                List<Rectangle> rects = WordRects(getWords(), textAnn.TextStart, textAnn.TextEnd);
                if (rects.Count > 0)
                {
                    return rects;
                }
            }
            LfRectangle r = ann.Rectangle;
            if (r.Width > 0 && r.Height > 0)
            {
                return new[] { new Rectangle(r.Left, r.Top, r.Width, r.Height) };
            }
            return new[] { new Rectangle(ann.Position.X, ann.Position.Y, IconSize, IconSize) };
        }

        /// <summary>
        /// Rectangles of the words that start or end within first..last (character positions,
        /// both inclusive).
        /// </summary>
        private static List<Rectangle> WordRects(List<WordLocationInfo> words, int first, int last)
        {
            List<Rectangle> rects = new List<Rectangle>();
            foreach (WordLocationInfo info in words)
            {
                if (info.word == null)
                {
                    continue;
                }
                if ((info.word.StartPosition >= first && info.word.StartPosition <= last)
                    || (info.word.EndPosition >= first && info.word.EndPosition <= last))
                {
                    rects.Add(new Rectangle(info.rect.Left, info.rect.Top, info.rect.Width, info.rect.Height));
                }
            }
            return rects;
        }

        private static string JoinText(string text, string comment)
        {
            if (string.IsNullOrEmpty(comment))
            {
                return text;
            }
            if (string.IsNullOrEmpty(text))
            {
                return comment;
            }
            return text + Environment.NewLine + comment;
        }

        public static Color ToColor(LfColor color)
        {
            return Color.FromArgb(color.R, color.G, color.B);
        }
    }

    /// <summary>
    /// Characters Start..Start+Length-1 of a page's text to highlight.
    /// </summary>
    internal class SearchHitMark
    {
        public int PageNumber;
        public int Start;
        public int Length;
        public Color Color;
    }
}
