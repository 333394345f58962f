// Stand-in for the repository server's SDK: pages (image, text, word locations), streams and annotations.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Obnevio.RepositoryAccess.Common;

namespace Obnevio.RepositoryAccess
{
    /// <summary>A stream read from the repository (page image, electronic file, attachment).</summary>
    public class ObnevioReadStream : MemoryStream
    {
        public ObnevioReadStream(byte[] data) : base(data, false) { }
    }

    /// <summary>A byte range: Start to End (inclusive, as the callers give it).</summary>
    public class StreamRange
    {
        public StreamRange(long start, long end)
        {
            Start = start;
            End = end;
        }

        public long Start { get; private set; }
        public long End { get; private set; }
    }

    /// <summary>Pages Start to End (1-based, inclusive).</summary>
    public class PageRange
    {
        public PageRange(int start, int end)
        {
            Start = Math.Min(start, end);
            End = Math.Max(start, end);
        }

        public int Start { get; private set; }
        public int End { get; private set; }
        public int Count { get { return End - Start + 1; } }
    }

    /// <summary>A set of page ranges.</summary>
    public class PageSet : IEnumerable<PageRange>
    {
        private readonly List<PageRange> m_ranges = new List<PageRange>();

        public PageSet() { }

        public PageSet(PageRange range)
        {
            m_ranges.Add(range);
        }

        public PageSet(IEnumerable<int> pages)
        {
            foreach (int p in pages.Distinct().OrderBy(p => p))
            {
                PageRange last = m_ranges.LastOrDefault();
                if (last != null && last.End + 1 == p)
                    m_ranges[m_ranges.Count - 1] = new PageRange(last.Start, p);
                else
                    m_ranges.Add(new PageRange(p, p));
            }
        }

        public PageRange this[int index] { get { return m_ranges[index]; } }
        public int Count { get { return m_ranges.Count; } }

        public void Add(PageRange range)
        {
            m_ranges.Add(range);
        }

        public int GetTotalPageCount()
        {
            return GetPageNumbers().Count();
        }

        /// <summary>The page numbers of the set, ascending, each once.</summary>
        public IEnumerable<int> GetPageNumbers()
        {
            return m_ranges.SelectMany(r => Enumerable.Range(r.Start, r.Count)).Distinct().OrderBy(p => p);
        }

        public IEnumerator<PageRange> GetEnumerator() { return m_ranges.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return m_ranges.GetEnumerator(); }
    }

    /// <summary>A word of a page's text: its character positions (0-based, end inclusive).</summary>
    public class WordInfo
    {
        public string Text;
        public int StartPosition;
        public int EndPosition;
    }

    /// <summary>Where a word of the page text lies on the page image (pixels).</summary>
    public class WordLocationInfo
    {
        public WordInfo word;
        public LfRectangle rect;
    }

    /// <summary>
    /// One page of a document: the stored image (PNG) and text. The text lies on the image as a grid of
    /// characters (page attributes left, top, charWidth, lineHeight), which gives the word locations.
    /// </summary>
    public class PageInfo : ObnevioObject
    {
        private readonly PageRecord m_page;
        private readonly DocumentInfo m_document;
        private Size? m_size;

        internal PageInfo(PageRecord page, DocumentInfo document) : base(document.Session)
        {
            m_page = page;
            m_document = document;
        }

        internal RepositoryStore Store { get { return m_document.Store; } }
        internal PageRecord Record { get { return m_page; } }

        public int PageId { get { return m_page.Id; } }
        public int PageNumber { get { return m_page.Number; } }
        public int EntryId { get { return m_page.EntryId; } }
        public DocumentInfo Document { get { return m_document; } }

        private string ImagePath { get { return Store.FullPath(m_page.ImageFile); } }
        private string TextPath { get { return Store.FullPath(m_page.TextFile); } }

        public bool HasImage { get { return ImagePath != null && File.Exists(ImagePath); } }
        public bool HasText { get { return TextPath != null && File.Exists(TextPath); } }
        public long ImageDataSize { get { return HasImage ? new FileInfo(ImagePath).Length : 0; } }
        public long TextDataSize { get { return HasText ? new FileInfo(TextPath).Length : 0; } }
        public int ImageWidth { get { return ImageSize.Width; } }
        public int ImageHeight { get { return ImageSize.Height; } }
        public int ImageDepth { get { return 24; } }
        public int ImageXResolution { get { return HasImage ? m_page.XResolution : 0; } }
        public int ImageYResolution { get { return HasImage ? m_page.YResolution : 0; } }
        public PageRotation ImageRotation { get { return PageRotation.None; } }
        public int ImageRotationAngle { get { return 0; } }

        private Size ImageSize
        {
            get
            {
                if (m_size == null)
                {
                    m_size = Size.Empty;
                    if (HasImage)
                    {
                        // PNG header: width and height are the big-endian integers at bytes 16 and 20.
                        byte[] head = new byte[24];
                        using (FileStream fs = File.OpenRead(ImagePath))
                            fs.Read(head, 0, head.Length);
                        m_size = new Size(BigEndian(head, 16), BigEndian(head, 20));
                    }
                }
                return m_size.Value;
            }
        }

        private static int BigEndian(byte[] b, int offset)
        {
            return (b[offset] << 24) | (b[offset + 1] << 16) | (b[offset + 2] << 8) | b[offset + 3];
        }

        /// <summary>The stored image (PNG bytes).</summary>
        public ObnevioReadStream ReadImage()
        {
            Store.DemandRead(Session.User, m_document.Record);
            if (!HasImage)
                throw new ObjectNotFoundException("Page " + PageNumber + " of document " + EntryId + " has no image.");
            return new ObnevioReadStream(File.ReadAllBytes(ImagePath));
        }

        /// <summary>A part of the page: the image as stored, or the text (UTF-8).</summary>
        public ObnevioReadStream ReadPagePart(PagePart part, LocationDataFormat format)
        {
            if (part == PagePart.Text)
                return new ObnevioReadStream(Encoding.UTF8.GetBytes(GetText()));
            return ReadImage();
        }

        public StreamReader ReadTextPagePart()
        {
            return new StreamReader(new MemoryStream(Encoding.UTF8.GetBytes(GetText())), Encoding.UTF8);
        }

        /// <summary>The page text ("" when the page has none).</summary>
        public string GetText()
        {
            Store.DemandRead(Session.User, m_document.Record);
            return HasText ? Store.ReadText(m_page) : "";
        }

        public ICollection<AnnotationBase> GetAnnotations()
        {
            return Store.Annotations
                .Where(a => a.EntryId == EntryId && a.PageNumber == PageNumber)
                .Select(a => AnnotationBase.Create(a, m_document))
                .ToList();
        }

        /// <summary>The words of the page text with their rectangles on the image.</summary>
        public List<WordLocationInfo> GetWordLocations()
        {
            var result = new List<WordLocationInfo>();
            string text = GetText();
            int line = 0, column = 0, i = 0;
            while (i < text.Length)
            {
                char c = text[i];
                if (c == '\n')
                {
                    line++;
                    column = 0;
                    i++;
                    continue;
                }
                if (char.IsWhiteSpace(c))
                {
                    column++;
                    i++;
                    continue;
                }
                int start = i, startColumn = column;
                while (i < text.Length && !char.IsWhiteSpace(text[i]))
                {
                    i++;
                    column++;
                }
                result.Add(new WordLocationInfo
                {
                    word = new WordInfo { Text = text.Substring(start, i - start), StartPosition = start, EndPosition = i - 1 },
                    rect = new LfRectangle(
                        m_page.Left + startColumn * m_page.CharWidth,
                        m_page.Top + line * m_page.LineHeight,
                        m_page.Left + column * m_page.CharWidth,
                        m_page.Top + (line + 1) * m_page.LineHeight),
                });
            }
            return result;
        }
    }

    public class PageInfoReader : ObnevioObjectReader<PageInfo>
    {
        internal PageInfoReader(IEnumerable<PageInfo> items) : base(items) { }
    }

    // ---- annotations ----

    public class NoteHistoryRecord
    {
        public DateTime ModificationDate { get; internal set; }
        public string Text { get; internal set; }
        public AccountReference User { get; internal set; }
    }

    public class AnnotationReason
    {
        public int Id { get; internal set; }
        public string Text { get; internal set; }
    }

    public static class Annotation
    {
        /// <summary>The reasons redactions and highlights may give (the audit reasons of the repository).</summary>
        public static ICollection<AnnotationReason> GetAnnotationReasons(Session session)
        {
            return session.Store.AuditReasons.Select(r => new AnnotationReason { Id = r.Id, Text = r.Text }).ToList();
        }
    }

    /// <summary>An annotation on a page.</summary>
    public class AnnotationBase
    {
        internal readonly AnnotationRecord Record;
        internal readonly DocumentInfo DocumentInfo;

        internal AnnotationBase(AnnotationRecord record, DocumentInfo document)
        {
            Record = record;
            DocumentInfo = document;
        }

        internal static AnnotationBase Create(AnnotationRecord record, DocumentInfo document)
        {
            switch (record.Type)
            {
                case AnnotationType.Note: return new NoteAnnotation(record, document);
                case AnnotationType.Highlight: return new HighlightAnnotation(record, document);
                case AnnotationType.Redaction: return new RedactionAnnotation(record, document);
                case AnnotationType.Underline: return new UnderlineAnnotation(record, document);
                case AnnotationType.Strikeout: return new StrikeoutAnnotation(record, document);
                case AnnotationType.TextBox: return new TextBoxAnnotation(record, document);
                case AnnotationType.Callout: return new CalloutAnnotation(record, document);
                case AnnotationType.Attachment: return new AttachmentAnnotation(record, document);
                default: return new AnnotationBase(record, document);
            }
        }

        public int ItemId { get { return Record.Id; } }
        public AnnotationType AnnotationType { get { return Record.Type; } }
        public int PageNumber { get { return Record.PageNumber; } }
        public string Comment { get { return Record.Comment; } }
        public DateTime Created { get { return Record.Created.ToLocalTime(); } }
        public DateTime LastModified { get { return Record.Modified.ToLocalTime(); } }
        public int ReasonId { get { return Record.ReasonId; } }
        public LfColor Color { get { return LfColor.Parse(Record.Color); } }
        public Point Position { get { return new Point(Record.X, Record.Y); } }
        public LfRectangle Rectangle { get { return new LfRectangle(Record.X, Record.Y, Record.X + Record.Width, Record.Y + Record.Height); } }

        public AccountReference Creator
        {
            get
            {
                UserRecord user = DocumentInfo.Store.UserByName(Record.Creator);
                if (user == null)
                    throw new ObnevioRepositoryException(ErrorCodes.AccountNotFound, "No account is named " + Record.Creator + ".");
                return new AccountReference(user, DocumentInfo.Session);
            }
        }
    }

    public class NoteAnnotation : AnnotationBase
    {
        internal NoteAnnotation(AnnotationRecord r, DocumentInfo d) : base(r, d) { }

        public string Text { get { return Record.Text; } }

        public IList<NoteHistoryRecord> GetHistory()
        {
            return new List<NoteHistoryRecord> { new NoteHistoryRecord { ModificationDate = LastModified, Text = Text, User = Creator } };
        }
    }

    /// <summary>An annotation over the characters TextStart..TextEnd (inclusive) of the page text.</summary>
    public class TextAnnotation : AnnotationBase
    {
        internal TextAnnotation(AnnotationRecord r, DocumentInfo d) : base(r, d) { }

        public int TextStart { get { return Record.TextStart; } }
        public int TextEnd { get { return Record.TextEnd; } }
    }

    public class HighlightAnnotation : TextAnnotation
    {
        internal HighlightAnnotation(AnnotationRecord r, DocumentInfo d) : base(r, d) { }
    }

    public class RedactionAnnotation : TextAnnotation
    {
        internal RedactionAnnotation(AnnotationRecord r, DocumentInfo d) : base(r, d) { }
    }

    public class UnderlineAnnotation : TextAnnotation
    {
        internal UnderlineAnnotation(AnnotationRecord r, DocumentInfo d) : base(r, d) { }
    }

    public class StrikeoutAnnotation : TextAnnotation
    {
        internal StrikeoutAnnotation(AnnotationRecord r, DocumentInfo d) : base(r, d) { }
    }

    public class TextBoxAnnotation : AnnotationBase
    {
        internal TextBoxAnnotation(AnnotationRecord r, DocumentInfo d) : base(r, d) { }

        public string Text { get { return Record.Text; } }
    }

    public class CalloutAnnotation : TextBoxAnnotation
    {
        internal CalloutAnnotation(AnnotationRecord r, DocumentInfo d) : base(r, d) { }
    }

    public class AttachmentAnnotation : AnnotationBase
    {
        internal AttachmentAnnotation(AnnotationRecord r, DocumentInfo d) : base(r, d) { }

        public string FileName { get { return Record.AttachmentName ?? System.IO.Path.GetFileName(Record.AttachmentFile ?? ""); } }
        public string MimeType { get { return Record.AttachmentMimeType; } }

        private string FilePath { get { return DocumentInfo.Store.FullPath(Record.AttachmentFile); } }

        public long AttachmentLength
        {
            get { return FilePath != null && File.Exists(FilePath) ? new FileInfo(FilePath).Length : 0; }
        }

        /// <summary>The attached file, or null when it is missing.</summary>
        public ObnevioReadStream GetAttachmentReader()
        {
            DocumentInfo.Store.DemandRead(DocumentInfo.Session.User, DocumentInfo.Record);
            return FilePath != null && File.Exists(FilePath) ? new ObnevioReadStream(File.ReadAllBytes(FilePath)) : null;
        }
    }
}

namespace Obnevio.RepositoryAccess.Common
{
    /// <summary>A rectangle in page pixels.</summary>
    public struct LfRectangle
    {
        public LfRectangle(int left, int top, int right, int bottom)
        {
            Left = left;
            Top = top;
            Right = right;
            Bottom = bottom;
        }

        public int Left { get; set; }
        public int Top { get; set; }
        public int Right { get; set; }
        public int Bottom { get; set; }
        public int Width { get { return Right - Left; } }
        public int Height { get { return Bottom - Top; } }
    }

    /// <summary>A colour; ToString gives #RRGGBB.</summary>
    public struct LfColor
    {
        public LfColor(byte r, byte g, byte b)
        {
            R = r;
            G = g;
            B = b;
        }

        public byte R { get; private set; }
        public byte G { get; private set; }
        public byte B { get; private set; }

        /// <summary>The colour as 0x00BBGGRR.</summary>
        public int ToBgr()
        {
            return R | (G << 8) | (B << 16);
        }

        public static LfColor Parse(string html)
        {
            string s = (html ?? "").TrimStart('#');
            int v;
            if (s.Length != 6 || !int.TryParse(s, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out v))
                return new LfColor(255, 255, 0);
            return new LfColor((byte)(v >> 16), (byte)(v >> 8), (byte)v);
        }

        public override string ToString()
        {
            return "#" + R.ToString("X2") + G.ToString("X2") + B.ToString("X2");
        }
    }

    /// <summary>A time of day (a Time field's value).</summary>
    public struct TimeOfDay
    {
        public TimeOfDay(int hour, int minute, int second)
        {
            Time = new TimeSpan(hour, minute, second);
        }

        public TimeSpan Time { get; private set; }

        public DateTime ToDateTime(int year, int month, int day)
        {
            return new DateTime(year, month, day).Add(Time);
        }

        public override string ToString()
        {
            return Time.ToString();
        }
    }
}
