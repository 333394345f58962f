using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.Common.Util;

namespace WebLinkControls
{
    /// <summary>
    /// These are the types of searches that are available.
    /// </summary>
    public enum SearchType
    {
        /// <summary>
        /// A free text search which searches the OCR'd text of ePages.
        /// </summary>
        TextSearch,

        /// <summary>
        /// A search on the name of one or more of the entries in your repository.
        /// </summary>
        NameSearch,

        /// <summary>
        /// A Field search is a search on the field data associated with entries in your repository.
        /// </summary>
        FieldSearch,

        /// <summary>
        /// A Fieldsearch with an independent database.  This has been retired.
        /// </summary>
        IndependentFieldSearch,

        /// <summary>
        /// This is a search which searches within a specific folder.  Some text search arguments can be used in this search.
        /// </summary>
        WithinFolderSearch,

        /// <summary>
        /// This search searches every entry within a volume.  You can pass in a volume and some search arguments.
        /// </summary>
        WithinVolumeSearch,

        /// <summary>
        /// A search on sticky notes which can be added to entries.
        /// </summary>
        StickyNoteSearch,

        /// <summary>
        /// A search for entries which were created between two dates.
        /// </summary>
        CreateDateSearch,

        /// <summary>
        /// A search which looks for entries which were last modified between two dates.
        /// </summary>
        ModifiedDateSearch,

        /// <summary>
        /// A search which will seach for documents wither a certain file extension or set of file extensions.
        /// </summary>
        ExtensionSearch,

        /// <summary>
        /// A search which will seatch for documents which have a certain number of pages.
        /// </summary>
        HasPagesSearch,

        /// <summary>
        /// A search which searches related entries.
        /// </summary>
        RelationshipSearch,

        /// <summary>
        /// A search that searches on tags.
        /// </summary>
        TagSearch,

        /// <summary>
        /// A search that searches record series.
        /// </summary>
        RecordSeriesSearch,

        /// <summary>
        /// A search which searches entries based on whether or not they are permanent entries.
        /// </summary>
        PermanentSearch,

        /// <summary>
        /// Searches based on whether or not an entry is a vital entry.
        /// </summary>
        VitalSearch,

        /// <summary>
        /// Searches based on whether an entry is frozen.
        /// </summary>
        FrozenSearch,

        /// <summary>
        /// Searches based on whether or not an entry is a cutoff entry.
        /// </summary>
        CutoffSearch,

        /// <summary>
        /// Searches based on the instuction of an entry.
        /// </summary>
        DispositionInstructionSearch,

        /// <summary>
        /// Searches based on the whether or not an entry is in eligibility.
        /// </summary>
        DispositionEligibilitySearch,

        /// <summary>
        /// Searches based on the current location of a record.
        /// </summary>
        CurrentLocationSearch,

        /// <summary>
        /// Searches based on the disposition number of an entry.
        /// </summary>
        DispositionAuthoritySearch,

        /// <summary>
        /// WebLink wrapper of search.
        /// This is used when passing search arguments from the front-end of WebLink (aspx).
        /// </summary>
        WebLinkSearch,

        /// <summary>
        /// Advanced search. This search combines search arguments in any other (legacy) search type.
        /// This search type is the catchment of all the arguments of all the above search types.
        /// </summary>
        AdvancedSearch
    };
}
