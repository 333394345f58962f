/*
 * Loads and saves the welcome-page bookmarks of a virtual directory as XML. The internal
 * constructor reads the XML into per-repository lists, and ToXml writes them back. Repository
 * lookups are case-insensitive and create an empty list on first use. ToXml leaves out
 * repositories with no bookmarks, so a lookup alone never adds an element to the saved file.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace WLConfigUtility
{
    /// <summary>The bookmarks of a virtual directory, per repository (&lt;Bookmarks&gt;&lt;Repository Name&gt;&lt;Bookmark/&gt;*).</summary>
    public class BookmarkConfiguration
    {
        /// <summary>
        /// The root element name that ToXml writes.
        /// </summary>
        internal const string ELEMENT = "Bookmarks";

        /// <summary>
        /// Case-insensitive keys mean that "Repo" and "repo" share one list: two Repository
        /// elements whose names differ only in case are merged on load and saved as one.
        /// </summary>
        private readonly Dictionary<string, RepositoryBookmarks> m_repositories =
            new Dictionary<string, RepositoryBookmarks>(StringComparer.OrdinalIgnoreCase);

        public BookmarkConfiguration()
        {
        }

        internal BookmarkConfiguration(XElement element)
        {
            // A null element gives an empty configuration, so a file without a Bookmarks section
            // reads the same as one with no bookmarks.
            if (element == null)
            {
                return;
            }
            foreach (XElement repository in element.Elements("Repository"))
            {
                // A Repository element without a Name attribute is filed under the empty name, the
                // same key that a null name gets from GetRepositoryBookmarks.
                RepositoryBookmarks bookmarks = GetRepositoryBookmarks((string)repository.Attribute("Name") ?? string.Empty);
                foreach (XElement bookmark in repository.Elements("Bookmark"))
                {
                    bookmarks.AddBookmark(new WLBookmark(bookmark));
                }
            }
        }

        /// <summary>The bookmarks of a repository; an empty list (kept) when it has none yet.</summary>
        public RepositoryBookmarks GetRepositoryBookmarks(string repositoryName)
        {
            RepositoryBookmarks bookmarks;
            // A null name is treated as the empty string, both for the lookup and for the stored
            // key.
            if (!m_repositories.TryGetValue(repositoryName ?? string.Empty, out bookmarks))
            {
                bookmarks = new RepositoryBookmarks();
                m_repositories[repositoryName ?? string.Empty] = bookmarks;
            }
            return bookmarks;
        }

        internal XElement ToXml()
        {
            XElement element = new XElement(ELEMENT);
            foreach (KeyValuePair<string, RepositoryBookmarks> pair in m_repositories)
            {
                // Skipping empty lists drops repositories created only by a lookup, or emptied
                // through RemoveBookmark.
                if (pair.Value.Count == 0)
                {
                    continue;
                }
                // The Name attribute takes the key as it was first stored, so the case of the
                // first spelling seen is the one saved.
                XElement repository = new XElement("Repository", new XAttribute("Name", pair.Key));
                // Bookmarks are written in list order, so their display order survives a save and
                // reload.
                for (int i = 0; i < pair.Value.Count; i++)
                {
                    repository.Add(pair.Value[i].ToXml());
                }
                element.Add(repository);
            }
            return element;
        }
    }

    /// <summary>The ordered bookmarks of one repository.</summary>
    public class RepositoryBookmarks
    {
        private readonly List<WLBookmark> m_bookmarks = new List<WLBookmark>();

        public int Count
        {
            get { return m_bookmarks.Count; }
        }

        public WLBookmark this[int index]
        {
            get { return m_bookmarks[index]; }
        }

        public void AddBookmark(WLBookmark bookmark)
        {
            m_bookmarks.Add(bookmark);
        }

        public void RemoveBookmark(int index)
        {
            // Later bookmarks shift down by one index, so a caller removing several bookmarks by
            // index should go from the highest index down.
            m_bookmarks.RemoveAt(index);
        }
    }

    /// <summary>A link shown on the welcome page: a document, folder, search form or web address.</summary>
    public class WLBookmark
    {
        public enum BOOKMARK_TYPE
        {
            /// <summary>
            /// The enum values are explicit numbers, and the parser below also accepts them, e.g.
            /// Type="2" reads as FOLDER.
            /// </summary>
            UNKNOWN = 0,
            DOCUMENT = 1,
            FOLDER = 2,
            WEB_LINK = 4,
            // The same type; SEARCH_FORM, declared last, is the name ToString gives on Mono.
            Searchform = 3,
            SEARCH_FORM = 3
        }

        private string m_displayText;

        public WLBookmark(BOOKMARK_TYPE bookmarkType, string link, string text)
        {
            BookmarkType = bookmarkType;
            Link = link;
            Text = text;
        }

        internal WLBookmark(XElement element)
        {
            BOOKMARK_TYPE type;
            // Enum.TryParse is case-sensitive here. A missing attribute, or a name such as
            // "folder", falls to UNKNOWN. Both "Searchform" and "SEARCH_FORM" read as 3.
            BookmarkType = Enum.TryParse((string)element.Attribute("Type"), out type) ? type : BOOKMARK_TYPE.UNKNOWN;
            Link = (string)element.Attribute("Link");
            Text = (string)element.Attribute("Text");
            // The raw attribute is kept, so when it is absent the field stays null and DisplayText
            // falls back to Text.
            m_displayText = (string)element.Attribute("DisplayText");
        }

        public BOOKMARK_TYPE BookmarkType { get; set; }

        /// <summary>The target: an entry id, a search form id or a URL.</summary>
        public string Link { get; set; }

        public string Text { get; set; }

        /// <summary>The text shown for the bookmark: set explicitly, else Text.</summary>
        public string DisplayText
        {
            get { return string.IsNullOrEmpty(m_displayText) ? Text : m_displayText; }
            set { m_displayText = value; }
        }

        internal XElement ToXml()
        {
            // A null Link or Text is written as "", so a save and reload turns null into the empty
            // string.
            XElement element = new XElement("Bookmark",
                new XAttribute("Type", BookmarkType.ToString()),
                new XAttribute("Link", Link ?? string.Empty),
                new XAttribute("Text", Text ?? string.Empty));
            // DisplayText is written only when it was set explicitly, so the fallback to Text is
            // never saved as a fixed value.
            if (!string.IsNullOrEmpty(m_displayText))
            {
                element.SetAttributeValue("DisplayText", m_displayText);
            }
            return element;
        }
    }
}
