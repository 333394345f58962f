/*
 * Lists the custom search forms of each repository by scanning the repository's search-forms
 * folder for designer files. SearchFormListing keeps one RepositorySearchForms per repository
 * name. That entry is built on first request, or rebuilt on demand by LoadRepositorySearchForms.
 * RepositorySearchForms creates a WLSearchForm for every non-preview designer file and loads its
 * name, description and version at once. Deleting goes through WLSearchForm.Delete, which removes
 * both the designer and the compiled file. Both paths come from the helper, using the repository
 * name and an ID that gets a "Preview_" prefix when the preview flag is set.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace WLConfigUtility
{
    /// <summary>The search forms of a virtual directory, per repository, read from its custom files.</summary>
    public class SearchFormListing
    {
        private readonly CustomizationHelper m_helper;
        /// <summary>
        /// Keys compare case-insensitively, so "Docs" and "docs" share one cached entry.
        /// </summary>
        private readonly Dictionary<string, RepositorySearchForms> m_repositories =
            new Dictionary<string, RepositorySearchForms>(StringComparer.OrdinalIgnoreCase);

        public SearchFormListing(CustomizationHelper helper)
        {
            m_helper = helper;
        }

        /// <summary>Reads the forms of a repository afresh.</summary>
        public void LoadRepositorySearchForms(string repoName)
        {
            // The new scan is built before the assignment, so if the constructor throws (missing
            // folder, unreadable designer XML) the previously cached entry stays in place.
            m_repositories[repoName] = new RepositorySearchForms(repoName, m_helper);
        }

        public RepositorySearchForms GetRepositorySearchForms(string repoName)
        {
            RepositorySearchForms forms;
            // The folder is scanned only on the first request for a name. Later calls return the
            // same instance, even if files changed on disk, until LoadRepositorySearchForms
            // replaces it.
            if (!m_repositories.TryGetValue(repoName, out forms))
            {
                forms = new RepositorySearchForms(repoName, m_helper);
                m_repositories[repoName] = forms;
            }
            return forms;
        }
    }

    /// <summary>The search forms of one repository, by ID (preview copies left out).</summary>
    public class RepositorySearchForms
    {
        private readonly string m_repoName;
        private readonly CustomizationHelper m_helper;
        /// <summary>
        /// The ordinal comparer makes GetSearchIDs return ids in ordinal order, so uppercase sorts
        /// before lowercase, for example "Zeta" before "alpha".
        /// </summary>
        private readonly SortedDictionary<string, WLSearchForm> m_forms = new SortedDictionary<string, WLSearchForm>(StringComparer.Ordinal);

        internal RepositorySearchForms(string repoName, CustomizationHelper helper)
        {
            m_repoName = repoName;
            m_helper = helper;
            foreach (string file in Directory.GetFiles(helper.GetSearchFormsFolder(repoName), "*.designer.xml"))
            {
                string id = Path.GetFileName(file);
                // Strips the extension from the file name, so "Invoices.designer.xml" gives the id
                // "Invoices".
                id = id.Substring(0, id.Length - ".designer.xml".Length);
                // The ordinal comparison is case-sensitive, so only ids starting exactly with
                // "Preview_" are skipped; "preview_x" would be listed.
                if (id.StartsWith("Preview_", StringComparison.Ordinal))
                {
                    continue;
                }
                WLSearchForm form = new WLSearchForm(repoName, id, helper);
                // LoadInformation parses the designer XML here, so one malformed designer file
                // makes the whole repository scan throw.
                form.LoadInformation();
                m_forms[id] = form;
            }
        }

        public ICollection<string> GetSearchIDs()
        {
            // Returns a copy of the keys, so callers such as RemoveAll can delete forms while
            // iterating.
            return new List<string>(m_forms.Keys);
        }

        public WLSearchForm this[string id]
        {
            // Throws KeyNotFoundException for ids not found by the scan, including preview copies.
            get { return m_forms[id]; }
        }

        /// <summary>Deletes the designer and compiled files of a form.</summary>
        public void DeleteForm(string id)
        {
            WLSearchForm form;
            // A listed form is deleted and dropped from the map so that GetSearchIDs stops
            // reporting it.
            if (m_forms.TryGetValue(id, out form))
            {
                form.Delete();
                m_forms.Remove(id);
            }
            else
            {
                // An id not in the map (created after the scan, or a preview key passed as the id)
                // still has its files removed through a temporary form with preview off.
                new WLSearchForm(m_repoName, id, m_helper).Delete();
            }
        }

        public void RemoveAll()
        {
            // Iterates a snapshot, because DeleteForm removes entries from m_forms.
            foreach (string id in GetSearchIDs())
            {
                DeleteForm(id);
            }
        }
    }

    /// <summary>
    /// A custom search form: its designer file (Weblink.SearchFormDesigner) and the compiled file
    /// the custom-search page reads (Weblink.SearchForm, written by SearchFormCompiler).
    /// </summary>
    public class WLSearchForm
    {
        /// <summary>
        /// The same root name is required by SearchFormCompiler, which selects "/" + DESIGNER_ROOT
        /// + "/SearchForm".
        /// </summary>
        public const string DESIGNER_ROOT = "Weblink.SearchFormDesigner";

        private readonly CustomizationHelper m_helper;

        /// <summary>Stored under a "Preview_" key so a preview never replaces the form.</summary>
        public bool preview;

        public WLSearchForm(string repoName, string id, CustomizationHelper helper)
        {
            RepositoryName = repoName;
            ID = id;
            m_helper = helper;
        }

        public string RepositoryName { get; private set; }
        public string ID { get; set; }
        public string SearchName { get; set; }
        public string Description { get; set; }
        /// <summary>"10" for forms of the table designer; empty for older layouts.</summary>
        public string Version { get; set; }
        public bool HasDesigner { get; set; }
        public bool HasCompiledFile { get; set; }

        private string FileKey
        {
            // For example, ID "Invoices" with preview set gives "Preview_Invoices", so preview
            // files never overwrite the real form's files.
            get { return (preview ? "Preview_" : string.Empty) + ID; }
        }

        public string GetDesignerPath()
        {
            return m_helper.GetSearchFormsDesignerFile(RepositoryName, FileKey);
        }

        public string GetCompiledPath()
        {
            return m_helper.GetSearchFormsCompiledFile(RepositoryName, FileKey);
        }

        /// <summary>Reads name, description and version from the designer file.</summary>
        public void LoadInformation()
        {
            string path = GetDesignerPath();
            // Both flags are set before the early return, so a form whose designer is missing
            // still reports whether a compiled file exists.
            HasDesigner = File.Exists(path);
            HasCompiledFile = File.Exists(GetCompiledPath());
            if (!HasDesigner)
            {
                // Without a designer, Version, SearchName and Description keep whatever they held
                // before (null on a new form).
                return;
            }
            XmlDocument doc = new XmlDocument();
            doc.Load(path);
            XmlNode root = doc.DocumentElement;
            XmlNode form = root.SelectSingleNode("SearchForm");
            Version = XmlConfigHelper.GetAttributeValue(root, "Version") ?? string.Empty;
            // A missing Name falls back to the ID; a missing Version or Description falls back to
            // empty.
            SearchName = XmlConfigHelper.GetAttributeValue(form, "Name") ?? ID;
            Description = XmlConfigHelper.GetAttributeValue(form, "Description") ?? string.Empty;
        }

        /// <summary>An empty designer document carrying the form's name, description and version.</summary>
        public XmlDocument GenerateBaseDesignerXml()
        {
            XmlDocument doc = new XmlDocument();
            XmlNode root = doc.AppendChild(doc.CreateElement(DESIGNER_ROOT));
            // An empty Version is left out, and LoadInformation reads a missing attribute back as
            // empty.
            if (!string.IsNullOrEmpty(Version))
            {
                XmlConfigHelper.AddAttribute(doc, root, "Version", Version);
            }
            // The four empty sections are the ones SearchFormCompiler reads: elements,
            // constraints, summary and sort options.
            XmlNode form = XmlConfigHelper.AddNode(doc, root, "SearchForm");
            XmlConfigHelper.AddAttribute(doc, form, "ID", ID);
            XmlConfigHelper.AddAttribute(doc, form, "Name", SearchName);
            XmlConfigHelper.AddAttribute(doc, form, "Description", Description);
            XmlConfigHelper.AddNode(doc, form, "SearchFormElements");
            XmlConfigHelper.AddNode(doc, form, "SearchConstraints");
            XmlConfigHelper.AddNode(doc, form, "Summary");
            XmlConfigHelper.AddNode(doc, form, "SortOptions");
            return doc;
        }

        internal void Delete()
        {
            // Each file is removed only if present, so a form with just one of the two files
            // deletes without error.
            foreach (string path in new string[] { GetDesignerPath(), GetCompiledPath() })
            {
                if (File.Exists(path))
                {
                    File.Delete(path);
                }
            }
        }
    }
}
