// Stand-in for the repository server's SDK: searches (the query syntax the callers build), hits and context hits.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Obnevio.RepositoryAccess
{
    /// <summary>
    /// A search of the repository. The command is parsed and evaluated by SearchQuery (BeginRun); results,
    /// hit counts, context hits and hit highlights are read afterwards. Searches are kept by SearchUuid
    /// until Close.
    /// </summary>
    public class Search : IDisposable
    {
        private static readonly ConcurrentDictionary<Guid, Search> s_searches = new ConcurrentDictionary<Guid, Search>();
        private SearchQuery.Result m_result;
        private readonly Guid m_uuid;

        public Search(Session session) : this(session, "") { }

        public Search(Session session, string command)
        {
            Session = session;
            UserName = session.UserName;
            Command = command;
            m_uuid = Guid.NewGuid();
            s_searches[m_uuid] = this;
        }

        public Session Session { get; private set; }
        private string UserName { get; set; }
        public string Command { get; set; }
        /// <summary>The search's handle for Get (a Guid, also read as its text).</summary>
        public string SearchUuid { get { return m_uuid.ToString(); } }
        /// <summary>The order of day, month and year in dates of the command, such as "MDY"; empty: the session's culture.</summary>
        public string DateFormat { get; set; }
        public FuzzyType FuzzyType { get; set; }
        public int FuzzyFactor { get; set; }
        public bool IsStemmingEnabled { get; set; }
        public bool WillIncludeShortcuts { get; set; }
        public bool IsComplete { get { return m_result != null; } }

        public static Search Get(Guid searchUuid, Session session)
        {
            Search search;
            if (!s_searches.TryGetValue(searchUuid, out search) || search.Session.Repository == null || session.Repository == null
                || !string.Equals(search.Session.Repository.ToString(), session.Repository.ToString(), StringComparison.OrdinalIgnoreCase))
                throw new ObjectNotFoundException("Search " + searchUuid + " was not found.");
            // A search outlives a session of the same user that timed out: it goes on with the new one.
            if (!search.Session.IsConnected && session.IsConnected && string.Equals(search.UserName, session.UserName, StringComparison.OrdinalIgnoreCase))
                search.Session = session;
            return search;
        }

        /// <summary>Runs the search (synchronously, whatever wait says). A command it cannot read raises 9084.</summary>
        public void BeginRun(bool wait)
        {
            var watch = System.Diagnostics.Stopwatch.StartNew();
            var query = new SearchQuery(Command, Session, this);
            m_result = query.Run();
            PerformanceMonitor.Report("Search.BeginRun", "Search", (int)watch.ElapsedMilliseconds, Session);
        }

        private SearchQuery.Result Result
        {
            get
            {
                if (m_result == null)
                    BeginRun(true);
                return m_result;
            }
        }

        public void Close()
        {
            Search removed;
            s_searches.TryRemove(m_uuid, out removed);
        }

        public void Dispose()
        {
            Close();
        }

        /// <summary>All hits of all results.</summary>
        public int GetHitCount()
        {
            return Result.Hits.Values.Sum(h => h.Count);
        }

        public int GetFullTextHitCount()
        {
            return Result.Hits.Values.Sum(h => h.Count(x => x.Type == HitType.DocumentText));
        }

        internal int HitCount(int entryId)
        {
            List<SearchQuery.Hit> hits;
            return Result.Hits.TryGetValue(entryId, out hits) ? hits.Count : 0;
        }

        public SearchResultListing GetResultListing(SearchListingSettings settings)
        {
            return GetResultListing(settings, int.MaxValue);
        }

        /// <summary>The whole result; the callers' row count is how many rows to fetch first, which an in-process
        /// listing has no need of (they page through RowCount rows beyond it).</summary>
        public SearchResultListing GetResultListing(SearchListingSettings settings, int rowsToPrefetch)
        {
            return new SearchResultListing(this, Result.Entries, settings);
        }

        public SearchResultListing GetResultListing(EntryListingBaseSettings settings)
        {
            var s = settings as SearchListingSettings;
            if (s == null)
            {
                s = new SearchListingSettings();
                if (settings != null)
                {
                    s.Columns.AddRange(settings.Columns);
                    s.SortColumn = settings.SortColumn;
                    s.SortDirection = settings.SortDirection;
                    s.Sorts.AddRange(settings.Sorts);
                    s.OmitOldVersions = settings.OmitOldVersions;
                }
            }
            return GetResultListing(s, int.MaxValue);
        }

        public ContextHitListing GetContextHitListing(int entryId)
        {
            return GetContextHitListing(entryId, 0);
        }

        /// <summary>The first maxHits hits in the entry (all when 0), each with a line of context.</summary>
        public ContextHitListing GetContextHitListing(int entryId, int maxHits)
        {
            List<SearchQuery.Hit> hits;
            if (!Result.Hits.TryGetValue(entryId, out hits) || hits.Count == 0)
                throw new ObnevioRepositoryException(ErrorCodes.NoHitsForEntry, "The entry has no hits.");
            return new ContextHitListing(entryId, hits.Count, hits.Take(maxHits <= 0 ? hits.Count : maxHits).Select(h => h.ToContextHit()).ToList());
        }

        public SearchHitHighlightReader GetHitHighlights(int entryId)
        {
            return GetHitHighlights(entryId, 0);
        }

        /// <summary>Where the text hits lie in the page text (all pages when pageNumber is 0).</summary>
        public SearchHitHighlightReader GetHitHighlights(int entryId, int pageNumber)
        {
            List<SearchQuery.Hit> hits;
            if (!Result.Hits.TryGetValue(entryId, out hits))
                hits = new List<SearchQuery.Hit>();
            return new SearchHitHighlightReader(hits
                .Where(h => h.Type == HitType.DocumentText && (pageNumber == 0 || h.PageNumber == pageNumber))
                .Select(h => new SearchHitHighlight { PageNumber = h.PageNumber, TextOffset = h.Offset, HitLength = h.Length }));
        }
    }

    public class ContextHit
    {
        public HitType HitType { get; internal set; }
        public int PageNumber { get; internal set; }
        public string Context { get; internal set; }
        /// <summary>Where Context starts in the page text.</summary>
        public int PageOffset { get; internal set; }
        public int Highlight1Offset { get; internal set; }
        public int Highlight1Length { get; internal set; }
        public int Highlight2Offset { get; internal set; }
        public int Highlight2Length { get; internal set; }
        public string FieldName { get; internal set; }
        public int AnnotationId { get; internal set; }
        public int EdocHitCount { get; internal set; }
    }

    /// <summary>The context hits of one entry; GetContextHit is 1-based.</summary>
    public class ContextHitListing : IDisposable
    {
        private readonly List<ContextHit> m_hits;

        internal ContextHitListing(int entryId, int total, List<ContextHit> hits)
        {
            EntryId = entryId;
            ContextHitCount = total;
            m_hits = hits;
        }

        public int EntryId { get; private set; }
        public int ContextHitCount { get; private set; }
        public int RowCount { get { return m_hits.Count; } }

        public ContextHit GetContextHit(int index)
        {
            return m_hits[index - 1];
        }

        public void Dispose()
        {
        }
    }

    public class SearchHitHighlight
    {
        public int PageNumber { get; internal set; }
        public int TextOffset { get; internal set; }
        public int HitLength { get; internal set; }
    }

    public class SearchHitHighlightReader : ObnevioObjectReader<SearchHitHighlight>
    {
        internal SearchHitHighlightReader(IEnumerable<SearchHitHighlight> items) : base(items) { }
    }

    /// <summary>
    /// Parses and evaluates a search command. The syntax:
    ///   query   := ["%YMD" date order] or ; or := and ("|" and)* ; and := unary (("&amp;" | "-" | "^N" | juxtaposition) unary)*
    ///   unary   := "(" query ")" | "{" constraint "}" | "*" | text
    ///   text    := a word or "a phrase" (wildcards * and ?, \ escapes; "" is a quote): the page text of documents
    ///   constraint := "LF:" cond ("," cond)* | "[Template]" [":" cond ("," cond)*] | "LFRM:" ...
    ///   cond    := name op value ; op := = &lt;&gt; &lt; &gt; &lt;= &gt;= ~= ; value := "quoted" or bare
    /// LF: names: Name, Type (D/B documents, F folders, S shortcuts), Lookin, Subfolders, Id, Ext, Tags,
    /// TemplateID, TemplateName, Created, Modified, Creator, Owner, Sticky, Callout, Textbox, AnnComment,
    /// TagComment, VerComment, VolName, VolID, AssociatedPages, OCR, Relation, RelationSrc, CheckoutUser,
    /// AnnStampName, Basic (with option letters N name, F fields, D text, A annotations; L and T: partial words,
    /// matched with any leading (L) or trailing (T) letters).
    /// Field conditions: [Field] or [Field](r) / [] (any field). LFRM: records; none are records here.
    /// </summary>
    internal class SearchQuery
    {
        internal class Hit
        {
            internal int EntryId, PageNumber, Offset, Length, AnnotationId;
            internal HitType Type;
            internal string FieldName, Text;

            internal ContextHit ToContextHit()
            {
                if (Type != HitType.DocumentText)
                    return new ContextHit { HitType = Type, PageNumber = PageNumber, Context = Text ?? "", Highlight1Offset = Offset, Highlight1Length = Length, FieldName = FieldName, AnnotationId = AnnotationId };
                string text = Text ?? "";
                int lineStart = Offset <= 0 ? 0 : text.LastIndexOf('\n', Math.Min(Offset, text.Length) - 1) + 1;
                int lineEnd = text.IndexOf('\n', Math.Min(Offset + Length, text.Length));
                if (lineEnd < 0)
                    lineEnd = text.Length;
                int start = Math.Max(lineStart, Offset - 60), end = Math.Min(lineEnd, Offset + Length + 60);
                return new ContextHit
                {
                    HitType = HitType.DocumentText,
                    PageNumber = PageNumber,
                    PageOffset = start,
                    Context = text.Substring(start, end - start).TrimEnd('\r'),
                    Highlight1Offset = Offset - start,
                    Highlight1Length = Length,
                };
            }
        }

        internal class Result
        {
            internal List<EntryRecord> Entries = new List<EntryRecord>();
            internal Dictionary<int, List<Hit>> Hits = new Dictionary<int, List<Hit>>();
        }

        private abstract class Node
        {
            internal abstract bool Match(EntryRecord e, SearchQuery q);
        }

        private class AndNode : Node
        {
            internal Node Left, Right;
            internal override bool Match(EntryRecord e, SearchQuery q) { bool a = Left.Match(e, q); return Right.Match(e, q) && a; }
        }

        private class OrNode : Node
        {
            internal Node Left, Right;
            internal override bool Match(EntryRecord e, SearchQuery q) { bool a = Left.Match(e, q); return Right.Match(e, q) | a; }
        }

        private class ExceptNode : Node
        {
            internal Node Left, Right;
            internal override bool Match(EntryRecord e, SearchQuery q) { return Left.Match(e, q) && !q.Quietly(() => Right.Match(e, q)); }
        }

        private class AllNode : Node
        {
            internal override bool Match(EntryRecord e, SearchQuery q) { return true; }
        }

        private class NoneNode : Node
        {
            internal override bool Match(EntryRecord e, SearchQuery q) { return false; }
        }

        private class TextNode : Node
        {
            internal List<string> Words;
            internal override bool Match(EntryRecord e, SearchQuery q) { return q.MatchText(e, Words); }
        }

        private class Cond
        {
            internal string Name, Op, Value, Row;
            internal bool IsField;
        }

        private class ConstraintNode : Node
        {
            internal string Template;       // null: LF constraint; "": any template
            internal bool IsRecords;
            internal List<Cond> Conds = new List<Cond>();
            internal override bool Match(EntryRecord e, SearchQuery q) { return q.MatchConstraint(e, this); }
        }

        private readonly string m_text;
        private readonly Session m_session;
        private readonly Search m_search;
        private readonly RepositoryStore m_store;
        private int m_pos;
        private string m_dateOrder;
        private bool m_recordHits = true;
        private Dictionary<int, List<Hit>> m_hits = new Dictionary<int, List<Hit>>();

        internal SearchQuery(string text, Session session, Search search)
        {
            m_text = text ?? "";
            m_session = session;
            m_search = search;
            m_store = session.Store;
        }

        internal Result Run()
        {
            Node root;
            try
            {
                // A leading %YMD-style header gives the order of the dates in the command.
                Match header = Regex.Match(m_text, @"^\s*%([YMD]{3})", RegexOptions.IgnoreCase);
                m_dateOrder = header.Success ? header.Groups[1].Value : null;
                m_pos = header.Length;
                root = ParseOr();
                SkipSpace();
                if (m_pos < m_text.Length)
                    throw Error("unexpected '" + m_text[m_pos] + "'");
            }
            catch (FormatException ex)
            {
                throw new ObnevioRepositoryException(ErrorCodes.InvalidSearch, "The search expression is invalid: " + ex.Message);
            }
            var result = new Result();
            foreach (EntryRecord e in m_store.Entries.Values.OrderBy(x => x.Id))
            {
                if (e.Id == RepositoryStore.RootId || !m_store.CanRead(m_session.User, e))
                    continue;
                if (e.Type == EntryType.Shortcut && !m_search.WillIncludeShortcuts)
                    continue;
                if (root.Match(e, this))
                {
                    result.Entries.Add(e);
                    List<Hit> hits;
                    if (m_hits.TryGetValue(e.Id, out hits))
                        result.Hits[e.Id] = hits.OrderBy(h => h.Type != HitType.DocumentText).ThenBy(h => h.PageNumber).ThenBy(h => h.Offset).ToList();
                }
            }
            return result;
        }

        /// <summary>Evaluates without recording hits (for the right side of "-").</summary>
        private bool Quietly(Func<bool> f)
        {
            bool old = m_recordHits;
            m_recordHits = false;
            try { return f(); }
            finally { m_recordHits = old; }
        }

        private void AddHit(Hit hit)
        {
            if (!m_recordHits)
                return;
            List<Hit> list;
            if (!m_hits.TryGetValue(hit.EntryId, out list))
                m_hits[hit.EntryId] = list = new List<Hit>();
            if (!list.Any(h => h.Type == hit.Type && h.PageNumber == hit.PageNumber && h.Offset == hit.Offset && h.FieldName == hit.FieldName && h.AnnotationId == hit.AnnotationId))
                list.Add(hit);
        }

        // ---- parser ----

        private static FormatException Error(string message)
        {
            return new FormatException(message);
        }

        private void SkipSpace()
        {
            while (m_pos < m_text.Length && char.IsWhiteSpace(m_text[m_pos]))
                m_pos++;
        }

        private char Peek()
        {
            SkipSpace();
            return m_pos < m_text.Length ? m_text[m_pos] : '\0';
        }

        private Node ParseOr()
        {
            Node left = ParseAnd();
            while (Peek() == '|')
            {
                m_pos++;
                left = new OrNode { Left = left, Right = ParseAnd() };
            }
            return left;
        }

        private Node ParseAnd()
        {
            Node left = ParseUnary();
            while (true)
            {
                char c = Peek();
                if (c == '&')
                {
                    m_pos++;
                    left = new AndNode { Left = left, Right = ParseUnary() };
                }
                else if (c == '-' && (m_pos + 1 >= m_text.Length || char.IsWhiteSpace(m_text[m_pos + 1]) || m_text[m_pos + 1] == '(' || m_text[m_pos + 1] == '{'))
                {
                    m_pos++;
                    left = new ExceptNode { Left = left, Right = ParseUnary() };
                }
                else if (c == '^')
                {
                    m_pos++;
                    while (m_pos < m_text.Length && char.IsDigit(m_text[m_pos]))
                        m_pos++;
                    left = new AndNode { Left = left, Right = ParseUnary() };
                }
                else if (c != '\0' && c != '|' && c != ')')
                    left = new AndNode { Left = left, Right = ParseUnary() };
                else
                    return left;
            }
        }

        private Node ParseUnary()
        {
            char c = Peek();
            if (c == '(')
            {
                m_pos++;
                if (Peek() == ')')
                {
                    m_pos++;
                    return new NoneNode();
                }
                Node inner = ParseOr();
                if (Peek() != ')')
                    throw Error("')' expected");
                m_pos++;
                return inner;
            }
            if (c == '{')
            {
                m_pos++;
                return ParseConstraint();
            }
            if (c == '*' && (m_pos + 1 >= m_text.Length || char.IsWhiteSpace(m_text[m_pos + 1]) || "()&|".IndexOf(m_text[m_pos + 1]) >= 0))
            {
                m_pos++;
                return new AllNode();
            }
            if (c == '\0' || c == ')' || c == '|' || c == '&' || c == '}')
                throw Error("a search term is missing");
            return ParseText();
        }

        /// <summary>A word or phrase; quoted parts are taken literally (a quote doubled inside them).</summary>
        private Node ParseText()
        {
            var sb = new StringBuilder();
            bool quotedWhole = m_text[m_pos] == '"';
            while (m_pos < m_text.Length)
            {
                char c = m_text[m_pos];
                if (c == '"')
                {
                    m_pos++;
                    while (true)
                    {
                        if (m_pos >= m_text.Length)
                            throw Error("closing quote missing");
                        if (m_text[m_pos] == '"')
                        {
                            if (m_pos + 1 < m_text.Length && m_text[m_pos + 1] == '"')
                            {
                                sb.Append('"');
                                m_pos += 2;
                                continue;
                            }
                            m_pos++;
                            break;
                        }
                        sb.Append(m_text[m_pos++]);
                    }
                    if (quotedWhole)
                        break;
                    continue;
                }
                if (char.IsWhiteSpace(c) || "()&|{}^".IndexOf(c) >= 0)
                    break;
                if (c == '\\' && m_pos + 1 < m_text.Length)
                {
                    sb.Append(c).Append(m_text[m_pos + 1]);
                    m_pos += 2;
                    continue;
                }
                sb.Append(c);
                m_pos++;
            }
            string text = Regex.Replace(sb.ToString(), @"^#{1,2}\d+(?=\D)", "");
            List<string> words = SplitWords(text);
            if (words.Count == 0)
                return new AllNode();
            return new TextNode { Words = words };
        }

        private Node ParseConstraint()
        {
            var node = new ConstraintNode();
            SkipSpace();
            int close = FindClose();
            string body = m_text.Substring(m_pos, close - m_pos);
            m_pos = close + 1;
            string rest;
            if (body.TrimStart().StartsWith("LFRM", StringComparison.OrdinalIgnoreCase))
            {
                node.IsRecords = true;
                return node;
            }
            Match lf = Regex.Match(body, @"^\s*LF\s*:", RegexOptions.IgnoreCase);
            if (lf.Success)
                rest = body.Substring(lf.Length);
            else
            {
                Match tpl = Regex.Match(body, @"^\s*\[((?:[^\]]|\]\])*)\]\s*(:?)");
                if (!tpl.Success)
                    throw Error("constraint '" + body + "' not understood");
                node.Template = tpl.Groups[1].Value.Replace("]]", "]");
                rest = tpl.Groups[2].Value.Length > 0 ? body.Substring(tpl.Length) : "";
            }
            foreach (Cond cond in ParseConds(rest, node.Template != null))
                node.Conds.Add(cond);
            return node;
        }

        /// <summary>The position of the '}' closing the constraint that starts at m_pos (quotes skipped).</summary>
        private int FindClose()
        {
            bool inQuote = false;
            for (int i = m_pos; i < m_text.Length; i++)
            {
                char c = m_text[i];
                if (c == '"')
                {
                    if (inQuote && i + 1 < m_text.Length && m_text[i + 1] == '"')
                    {
                        i++;
                        continue;
                    }
                    inQuote = !inQuote;
                }
                else if (c == '}' && !inQuote)
                    return i;
            }
            throw Error("'}' expected");
        }

        private static readonly Regex s_cond = new Regex(
            @"\G\s*(?:(?:LF\s*:\s*)?(?<name>[A-Za-z_]\w*)|\[(?<field>(?:[^\]]|\]\])*)\](?:\((?<row>r\d*)\))?)\s*(?<op>~=|<>|<=|>=|=|<|>)\s*(?:""(?<q>(?:[^""]|"""")*)""|(?<bare>[^,]*?))\s*(?:,|$)",
            RegexOptions.IgnoreCase);

        private static IEnumerable<Cond> ParseConds(string text, bool fieldConstraint)
        {
            int pos = 0;
            var result = new List<Cond>();
            while (pos < text.Length && text.Substring(pos).Trim().Length > 0)
            {
                Match m = s_cond.Match(text, pos);
                if (!m.Success || m.Length == 0)
                    throw Error("condition '" + text.Substring(pos) + "' not understood");
                var cond = new Cond
                {
                    IsField = m.Groups["field"].Success,
                    Name = m.Groups["field"].Success ? m.Groups["field"].Value.Replace("]]", "]") : m.Groups["name"].Value,
                    Op = m.Groups["op"].Value,
                    Value = m.Groups["q"].Success ? m.Groups["q"].Value.Replace("\"\"", "\"") : m.Groups["bare"].Value.Trim(),
                    Row = m.Groups["row"].Success ? m.Groups["row"].Value : null,
                };
                if (fieldConstraint && !cond.IsField)
                    throw Error("field condition expected in '" + text + "'");
                result.Add(cond);
                pos += m.Length;
            }
            return result;
        }

        // ---- words and wildcards ----

        private static readonly Regex s_word = new Regex(@"(?:\\.|[\w*?])+");

        /// <summary>The words of a search term (wildcards and escapes kept).</summary>
        private static List<string> SplitWords(string text)
        {
            return s_word.Matches(text).Cast<Match>().Select(m => m.Value).ToList();
        }

        /// <summary>A pattern with * and ? (\ escapes the next character) as a whole-string regex.</summary>
        private static Regex Wildcard(string pattern)
        {
            var sb = new StringBuilder("^");
            for (int i = 0; i < pattern.Length; i++)
            {
                char c = pattern[i];
                if (c == '\\' && i + 1 < pattern.Length)
                    sb.Append(Regex.Escape(pattern[++i].ToString()));
                else if (c == '*')
                    sb.Append(".*");
                else if (c == '?')
                    sb.Append('.');
                else
                    sb.Append(Regex.Escape(c.ToString()));
            }
            sb.Append('$');
            return new Regex(sb.ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant);
        }

        private static readonly Regex s_textWord = new Regex(@"\w+");

        /// <summary>Where the word sequence occurs in the text: (offset, length) of each occurrence.</summary>
        private static List<KeyValuePair<int, int>> FindWords(string text, List<string> words)
        {
            var found = new List<KeyValuePair<int, int>>();
            List<Match> tokens = s_textWord.Matches(text ?? "").Cast<Match>().ToList();
            List<Regex> patterns = words.Select(Wildcard).ToList();
            for (int i = 0; i + patterns.Count <= tokens.Count; i++)
            {
                bool all = true;
                for (int j = 0; j < patterns.Count && all; j++)
                    all = patterns[j].IsMatch(tokens[i + j].Value);
                if (all)
                {
                    Match last = tokens[i + patterns.Count - 1];
                    found.Add(new KeyValuePair<int, int>(tokens[i].Index, last.Index + last.Length - tokens[i].Index));
                }
            }
            return found;
        }

        private EntryRecord Content(EntryRecord e)
        {
            return e.Type == EntryType.Shortcut ? m_store.Entry(e.TargetId) ?? e : e;
        }

        // ---- evaluation ----

        /// <summary>Full-text: the words occur in a page text of the document.</summary>
        private bool MatchText(EntryRecord e, List<string> words)
        {
            EntryRecord doc = Content(e);
            if (doc.Type != EntryType.Document)
                return false;
            bool any = false;
            foreach (PageRecord page in doc.Pages)
            {
                string text = m_store.ReadText(page);
                foreach (KeyValuePair<int, int> hit in FindWords(text, words))
                {
                    any = true;
                    AddHit(new Hit { EntryId = e.Id, Type = HitType.DocumentText, PageNumber = page.Number, Offset = hit.Key, Length = hit.Value, Text = text });
                }
            }
            return any;
        }

        private bool MatchConstraint(EntryRecord e, ConstraintNode node)
        {
            if (node.IsRecords)
                return false;
            EntryRecord content = Content(e);
            if (node.Template != null)
            {
                if (node.Template.Length > 0 && !string.Equals(content.TemplateName, node.Template, StringComparison.OrdinalIgnoreCase))
                    return false;
                if (node.Template.Length == 0 && node.Conds.Count == 0 && string.IsNullOrEmpty(content.TemplateName))
                    return false;
                bool all = true;
                foreach (Cond c in node.Conds)
                    all &= MatchField(e, content, c);
                return all;
            }
            string types = null;
            bool subfolders = true;
            foreach (Cond c in node.Conds)
            {
                if (string.Equals(c.Name, "type", StringComparison.OrdinalIgnoreCase))
                    types = c.Value.ToUpperInvariant();
                else if (string.Equals(c.Name, "subfolders", StringComparison.OrdinalIgnoreCase))
                    subfolders = c.Value.Trim() != "0";
            }
            if (types != null && types != "*")
            {
                bool ok = (e.Type == EntryType.Document && (types.Contains("D") || types.Contains("B")))
                    || (e.IsFolder && types.Contains("F"))
                    || (e.Type == EntryType.Shortcut && types.Contains("S"));
                if (!ok)
                    return false;
            }
            bool result = true;
            foreach (Cond c in node.Conds)
            {
                string name = c.Name.ToLowerInvariant();
                if (name == "type" || name == "subfolders" || name == "option")
                    continue;
                if (name == "lookin")
                    result &= MatchLookIn(e, c.Value, subfolders);
                else
                    result &= MatchLF(e, content, name, c, node);
            }
            return result;
        }

        private bool MatchLookIn(EntryRecord e, string path, bool subfolders)
        {
            EntryRecord folder = m_store.EntryByPath(path);
            if (folder == null)
                throw new ObnevioRepositoryException(ErrorCodes.NotFound, "The folder " + path + " was not found.");
            if (e.Id == folder.Id)
                return false;
            return subfolders ? m_store.IsWithin(e, folder.Id) : e.ParentId == folder.Id;
        }

        private bool MatchLF(EntryRecord e, EntryRecord content, string name, Cond c, ConstraintNode node)
        {
            switch (name)
            {
                case "name":
                    return CompareText(e.Name, c);
                case "id":
                    return CompareNumber(e.Id, c);
                case "ext":
                    return content.HasEdoc && CompareText(content.Extension, c);
                case "tags":
                    return e.Tags.Any(t => CompareText(TagName(t.Key), c));
                case "tagcomment":
                    return e.Tags.Any(t => CompareText(t.Value, c));
                case "templateid":
                    TemplateRecord t0 = m_store.TemplateByName(content.TemplateName);
                    return CompareNumber(t0 == null ? 0 : t0.Id, c);
                case "templatename":
                    return CompareText(content.TemplateName ?? "", c);
                case "created":
                    return CompareDate(e.Created.ToLocalTime(), c);
                case "modified":
                    return CompareDate(e.Modified.ToLocalTime(), c);
                case "creator":
                case "owner":
                    return CompareText(e.Creator, c);
                case "sticky":
                    return MatchAnnotations(e, content, c, a => a.Type == AnnotationType.Note, a => a.Text);
                case "callout":
                    return MatchAnnotations(e, content, c, a => a.Type == AnnotationType.Callout, a => a.Text);
                case "textbox":
                    return MatchAnnotations(e, content, c, a => a.Type == AnnotationType.TextBox, a => a.Text);
                case "anncomment":
                    return MatchAnnotations(e, content, c, a => true, a => a.Comment);
                case "vercomment":
                    return content.VersionGroup != 0 && CompareText(content.VersionNote, c);
                case "volname":
                    return content.Type == EntryType.Document && CompareText(content.VolumeName, c);
                case "volid":
                    VolumeRecord v = m_store.Volumes.FirstOrDefault(x => string.Equals(x.Name, content.VolumeName, StringComparison.OrdinalIgnoreCase));
                    return content.Type == EntryType.Document && v != null && CompareNumber(v.Id, c);
                case "associatedpages":
                    bool hasPages = content.Pages.Count > 0;
                    return content.Type == EntryType.Document && CompareText(hasPages ? "Y" : "N", c);
                case "ocr":
                    int withText = content.Pages.Count(p => !string.IsNullOrEmpty(p.TextFile));
                    string state = content.Pages.Count == 0 || withText == 0 ? "NONE" : withText == content.Pages.Count ? "ALL" : "SOME";
                    return content.Type == EntryType.Document && (CompareText(state, c) || (c.Value.Equals("SOME", StringComparison.OrdinalIgnoreCase) && state == "ALL" && c.Op == "="));
                case "relation":
                    return m_store.Links.Any(l => l.TargetId == e.Id && CompareNumber(l.TypeId, c));
                case "relationsrc":
                    return m_store.Links.Any(l => l.SourceId == e.Id && CompareNumber(l.TypeId, c));
                case "checkoutuser":
                case "annstampname":
                    return c.Op == "<>";
                case "basic":
                    Cond option = node.Conds.FirstOrDefault(x => string.Equals(x.Name, "option", StringComparison.OrdinalIgnoreCase));
                    return MatchBasic(e, content, c, option == null ? "" : option.Value.ToUpperInvariant());
                default:
                    throw new ObnevioRepositoryException(ErrorCodes.InvalidSearch, "The search expression is invalid: unknown property " + c.Name + ".");
            }
        }

        /// <summary>Basic search: the words in the name (N), field values (F), page text (D) or annotations (A).</summary>
        private bool MatchBasic(EntryRecord e, EntryRecord content, Cond c, string options)
        {
            bool name = options.Contains("N"), fields = options.Contains("F"), text = options.Contains("D"), ann = options.Contains("A");
            if (!name && !fields && !text && !ann)
                name = fields = text = ann = true;
            List<string> words = SplitWords(c.Value).Select(w => (options.Contains("L") ? "*" : "") + w + (options.Contains("T") ? "*" : "")).ToList();
            bool negate = c.Op == "<>";
            var wordCond = new Cond { Op = "~=", Value = string.Join(" ", words) };
            bool found = false;
            if (name)
                found |= CompareText(e.Name, wordCond);
            if (fields)
                found |= content.FieldValues.Any(kv => kv.Value.Any(v => MatchFieldValue(e, kv.Key, v, wordCond)));
            if (text && words.Count > 0)
                found |= MatchText(e, words);
            if (ann)
                found |= MatchAnnotations(e, content, wordCond, a => true, a => a.Text + " " + a.Comment);
            return negate ? !found : found;
        }

        private bool MatchAnnotations(EntryRecord e, EntryRecord content, Cond c, Func<AnnotationRecord, bool> which, Func<AnnotationRecord, string> text)
        {
            var anns = m_store.Annotations.Where(a => a.EntryId == content.Id && which(a)).ToList();
            if (c.Op == "<>")
                return !anns.Any(a => CompareText(text(a), new Cond { Op = "=", Value = c.Value }));
            bool any = false;
            foreach (AnnotationRecord a in anns)
            {
                if (CompareText(text(a), c))
                {
                    any = true;
                    AddHit(new Hit { EntryId = e.Id, Type = HitType.Comment, PageNumber = a.PageNumber, AnnotationId = a.Id, Text = text(a), Length = text(a).Length });
                }
            }
            return any;
        }

        private string TagName(int id)
        {
            TagRecord t = m_store.Tags.FirstOrDefault(x => x.Id == id);
            return t == null ? "" : t.Name;
        }

        /// <summary>
        /// A field condition: [Field] (or [] for any field) against the entry's values. &lt;&gt; holds when the entry
        /// has the field and none of its values is equal.
        /// </summary>
        private bool MatchField(EntryRecord e, EntryRecord content, Cond c)
        {
            if (c.Name.Length > 0 && m_store.FieldByName(c.Name) == null)
                throw new ObnevioRepositoryException(ErrorCodes.InvalidSearch, "The search expression is invalid: unknown field " + c.Name + ".");
            List<KeyValuePair<string, List<object>>> fields = content.FieldValues
                .Where(kv => kv.Value.Count > 0 && (c.Name.Length == 0 || string.Equals(kv.Key, c.Name, StringComparison.OrdinalIgnoreCase)))
                .ToList();
            if (c.Op == "<>")
                return fields.Count > 0 && !fields.Any(kv => kv.Value.Any(v => MatchFieldValue(e, kv.Key, v, new Cond { Op = "=", Value = c.Value }, false)));
            bool any = false;
            foreach (KeyValuePair<string, List<object>> kv in fields)
                foreach (object v in kv.Value)
                    any |= MatchFieldValue(e, kv.Key, v, c);
            return any;
        }

        /// <summary>Numbers and dates compare by value when the wanted value reads as one, else as text.</summary>
        private bool MatchFieldValue(EntryRecord e, string fieldName, object value, Cond c, bool recordHit = true)
        {
            FieldRecord field = m_store.FieldByName(fieldName);
            bool match;
            decimal number;
            bool hasTime;
            DateTime date;
            if (value is DateTime && c.Op != "~=" && TryParseDate(c.Value, out date, out hasTime))
                match = CompareDate((DateTime)value, c);
            else if ((value is decimal || value is long) && c.Op != "~=" && TryParseNumber(c.Value, out number))
                match = CompareNumber(Convert.ToDecimal(value, CultureInfo.InvariantCulture), c);
            else
                match = CompareText(FieldText(value, CultureInfo.InvariantCulture), c) || CompareText(FieldText(value, CultureInfo.CurrentCulture), c);
            if (match && recordHit)
            {
                string text = FieldText(value, CultureInfo.CurrentCulture);
                AddHit(new Hit { EntryId = e.Id, Type = HitType.Field, FieldName = field != null ? field.Name : fieldName, Text = text, Length = text.Length });
            }
            return match;
        }

        private static string FieldText(object value, CultureInfo culture)
        {
            if (value is DateTime)
            {
                DateTime d = (DateTime)value;
                return d.TimeOfDay == TimeSpan.Zero ? d.ToString("d", culture) : d.ToString("g", culture);
            }
            return Convert.ToString(value, culture);
        }

        private static bool TryParseNumber(string text, out decimal number)
        {
            return decimal.TryParse(text, NumberStyles.Number, CultureInfo.InvariantCulture, out number)
                || decimal.TryParse(text, NumberStyles.Number, CultureInfo.CurrentCulture, out number);
        }

        private static bool CompareText(string actual, Cond c)
        {
            actual = actual ?? "";
            switch (c.Op)
            {
                case "=":
                    return Wildcard(c.Value).IsMatch(actual);
                case "<>":
                    return !Wildcard(c.Value).IsMatch(actual);
                case "~=":
                    List<string> words = SplitWords(c.Value);
                    return words.Count == 0 || words.All(w => FindWords(actual, new List<string> { w }).Count > 0);
                default:
                    int cmp = string.Compare(actual, c.Value, StringComparison.CurrentCultureIgnoreCase);
                    return Ordered(cmp, c.Op);
            }
        }

        private static bool Ordered(int cmp, string op)
        {
            switch (op)
            {
                case "<": return cmp < 0;
                case ">": return cmp > 0;
                case "<=": return cmp <= 0;
                case ">=": return cmp >= 0;
                case "<>": return cmp != 0;
                default: return cmp == 0;
            }
        }

        private static bool CompareNumber(decimal actual, Cond c)
        {
            if (c.Value.Trim() == "*")
                return c.Op != "<>";
            decimal wanted;
            if (!TryParseNumber(c.Value, out wanted))
                throw new ObnevioRepositoryException(ErrorCodes.InvalidSearch, "The search expression is invalid: " + c.Value + " is no number.");
            return Ordered(actual.CompareTo(wanted), c.Op == "~=" ? "=" : c.Op);
        }

        /// <summary>Dates compare by day when the value has no time: &lt;= takes in the whole day.</summary>
        private bool CompareDate(DateTime actual, Cond c)
        {
            if (c.Value.Trim() == "*")
                return c.Op != "<>";
            bool hasTime;
            DateTime wanted = ParseDate(c.Value, out hasTime);
            if (hasTime)
                return Ordered(actual.CompareTo(wanted), c.Op == "~=" ? "=" : c.Op);
            DateTime day = actual.Date;
            return Ordered(day.CompareTo(wanted.Date), c.Op == "~=" ? "=" : c.Op);
        }

        private DateTime ParseDate(string text, out bool hasTime)
        {
            DateTime d;
            if (!TryParseDate(text, out d, out hasTime))
                throw new ObnevioRepositoryException(ErrorCodes.InvalidSearch, "The search expression is invalid: " + text + " is no date.");
            return d;
        }

        /// <summary>A date in the command's %-header or the search's DateFormat order (such as MDY), ISO, or the session's culture.</summary>
        private bool TryParseDate(string text, out DateTime result, out bool hasTime)
        {
            string s = text.Trim();
            hasTime = Regex.IsMatch(s, @"\d:\d");
            string order = (m_dateOrder ?? m_search.DateFormat ?? "").ToUpperInvariant().Replace("%", "");
            Match m = Regex.Match(s, @"^(\d{1,4})[-/.](\d{1,2})[-/.](\d{1,4})(.*)$");
            if (m.Success && order.Length == 3 && !Regex.IsMatch(m.Groups[1].Value, @"^\d{4}$"))
            {
                var parts = new Dictionary<char, int>();
                for (int i = 0; i < 3; i++)
                    parts[order[i]] = int.Parse(m.Groups[i + 1].Value, CultureInfo.InvariantCulture);
                int year, month, day;
                if (parts.TryGetValue('Y', out year) && parts.TryGetValue('M', out month) && parts.TryGetValue('D', out day)
                    && month >= 1 && month <= 12 && day >= 1 && day <= DateTime.DaysInMonth(year < 100 ? 2000 + year : year, month))
                {
                    DateTime time;
                    result = new DateTime(year < 100 ? 2000 + year : year, month, day);
                    if (hasTime && DateTime.TryParse(m.Groups[4].Value.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, out time))
                        result = result.Add(time.TimeOfDay);
                    return true;
                }
            }
            return DateTime.TryParseExact(s, new[] { "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out result)
                || DateTime.TryParse(s, m_session.Locale, DateTimeStyles.None, out result)
                || DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, out result)
                || DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out result);
        }
    }
}
