using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace WebLinkControls
{
    /// <summary>
    /// Holds volume rows as flat strings; the field name is bound by the browser-side type, so
    /// renaming it breaks the JSON contract.
    /// </summary>
    [Serializable]
    public class VolumeData
    {
        /// <summary>
        /// Receives the data from the repository which represents the volumes
        /// Use the fields from the VolumeDatum class to format the data.
        /// <remarks>string[][] is required by the response.d.ts</remarks>
        /// <remarks>Do not remove</remarks>
        /// </summary>
        public string[] volumeData;
    }

    /// <summary>
    /// A datum which stores repository location information. Does not include the repository name.
    /// </summary>
    [Serializable]
    public class LocationData
    {
        /// <summary>
        /// This will hold an array of data in the following format.</br>
        /// Fields labeled as (R) are required. </br>
        /// Fields labeled as (O) are optional and are not required.</br>
        /// Repo info:</br>
        /// [location]  = in all others it is volume#/docid, in repo info it is just repository info</br>
        /// [2] (R) = userImpliedAccess</br>
        /// [3] (R) = userName</br>
        /// doc info:</br>
        /// [size]  =above location the default date string</br>
        ///     //note current is the only reference to checkCurrent</br>
        /// Folder info:</br>
        /// [12]  =in all serarchable lists with locations,volume name is stored here if the object is for search results columnPicker</br>
        /// </br>
        /// The format is as Follows.</br>
        /// [0] (R) = Current is for if it is the current version of the doc</br>
        /// [1] (R) = Type, a number representing what type this is:</br>
        ///                 0 = Volume</br>
        ///                 1 = Folder</br>
        ///                 2 = Document</br>
        ///                 3 = Needs Importing</br>
        /// [2] (R) = Extension</br>
        /// [3] (R) = Anno Size</br>
        /// [4] (R) = Date and time format identical to {@link AppUtility.LFUtility#GetLocalDateTimeString} output</br> 
        /// </br>
        /// Entry Info:</br>
        /// [9] (O) = User who last modified document full name (or username if full name is empty string)</br>
        /// [10] (O)= repeated date format in [4]</br>
        /// [11] (O)= User who created document full name (or username if full name is empty string).</br>
        /// </br>
        /// Search Scoring Info:</br>
        /// [13] (O)= search score</br>
        /// 
        /// <remarks>string[][] is required by the response.d.ts</remarks>
        /// <remarks>Do not remove</remarks>
        /// </summary>
        public string[] locationData;
    }

    /// <summary>
    /// A class with array of relationship names and values. Does not include entry id.
    /// </summary>
    [Serializable]
    public class RelationshipData
    {
        /// <summary>
        /// This will hold an array of data in the following format.</br>
        /// ALL Fields labeled as (R) are required. </br>
        /// ALL Fields labeled as (O) are optional and are not required.</br>
        /// </br>
        /// [0] (R) = Relationship type</br>
        /// [1] (R) = Relationship name</br>
        /// [2] (O) = Entry name</br>
        /// [3] (O) = Locator</br>
        /// 
        /// <remarks>string[2][] is required by the metadata.d.ts</remarks>
        /// <remarks>Do not remove</remarks>
        /// </summary>
        public string[] names;
        /// <summary>
        /// Parallel to names, so values[i] belongs to names[i] and both arrays should keep the same
        /// length.
        /// </summary>
        public string[] values;

    }


    /// <summary>
    /// Unlike its neighbours this class has no Serializable attribute, so it travels only through
    /// JSON serialization.
    /// </summary>
    public class ReviewPeriodCycle
    {
        /// <summary>
        /// This will hold an array of data in the following format.</br>
        /// ALL Fields labeled as (R) are required. </br>
        /// ALL Fields labeled as (O) are optional and are not required.</br>
        /// </br>
        /// [0] (R) = ReviewSchedule description</br>
        /// [1] (R) = ReviewSchedule code</br>
        /// 
        /// <remarks>string[2][] is required by the metadata.d.ts</remarks>
        /// <remarks>Do not remove</remarks>
        /// </summary>
        public string[] description;
        /// <summary>
        /// Parallel to description, so code[i] pairs with description[i]; both arrays should stay
        /// equal in length.
        /// </summary>
        public string[] code;

    }

    /// <summary>
    /// A class wrapper for an array of string arrays which describe a certain field.
    /// </summary>
    [Serializable]
    public class FieldData
    {
        /// <summary>
        /// This will hold an array of data in the following format.</br>
        /// Fields labeled as (R) are required. </br>
        /// Fields labeled as (O) are optional and are not required.</br>
        /// </br>
        /// [0] (R) = Field ID</br>
        /// [1] (R) = Display Name</br>
        /// [2] (R) = Field Name</br>
        /// [3] (O) = Description (tooltip)</br>
        /// [4] (R) = IsList (list item)</br>
        /// [5] (R) = IsEdited</br>
        /// [6] (R) = Is Field Required</br>
        /// [7] (R) = Is Field in Template Required</br>
        /// [8] (R) = Is current entry indexed for Field</br>
        /// [9] (R) = Max Int value</br>
        /// [10] (R) = Min Int value</br>
        /// [11] (R) = Max Number value</br>
        /// [12] (R) = Min Number value</br>
        /// [13] (R) = Max value base 10 exponent</br>
        /// [14] (R) = Max string length</br>
        /// [15] (R) = User implied access</br>
        /// [16] (R) = Length of string</br>
        /// [17] (R) = Field type</br>
        /// </br>
        /// 
        /// <remarks>string[2][] is required by the metadata.d.ts</remarks>
        /// <remarks>Do not remove</remarks>
        /// </summary>
        public string[] fieldData;
        /// <summary>
        /// The types of fields (eg string, int, etc)
        /// </summary>
        public int[] fTypes;
        /// <summary>
        /// The values for the list items
        /// </summary>
        public List<string>[] listFieldArray;
        //Below is used for column picker specifically
        /// <summary>
        /// The display names of the fields
        /// </summary>
        public string[] fieldDisplayNames;
        /// <summary>
        /// the search Ids of the fields
        /// </summary>
        public int[] fieldIDs;
        /// <summary>
        /// Group ids for the fields listed in fieldIDs, kept by position; a field outside any group
        /// still needs an entry to keep the lists aligned.
        /// </summary>
        public List<int> fieldGroupIds;
        /// <summary>
        /// One flag per field in fieldIDs order, telling the column picker whether the current
        /// entry is indexed for that field.
        /// </summary>
        public List<bool> indexedList;
        /// <summary>
        /// The child fields for string lists and group blocks
        /// </summary>
        public List<List<int>> childrenArray;
    }

    //similar to field data but for searchable lists
    /// <summary>
    /// Holder class for a list field's values
    /// </summary>
    [Serializable]
    public class ListFieldData
    {
        /// <summary>
        /// Receives the data from the repository which represents the fieldvalues in the list.
        /// The zero index is the default value
        /// </summary>
        public string[] fieldValues;
        /// <summary>
        /// Kept alongside fieldValues, whose first element also carries the default, so the two
        /// should agree when both are filled.
        /// </summary>
        public string defaultValue;
    }

    /// <summary>
    /// The datum class for the templates.
    /// </summary>
    [Serializable]
    public class TemplateData
    {
        /// <summary>
        /// Raw template rows for the client; the display names and ids below are kept by position
        /// for the column picker.
        /// </summary>
        public string[] templateData;
        /// <summary>
        /// Same order as templateIds, so templateDisplayNames[i] names the template with id
        /// templateIds[i].
        /// </summary>
        public string[] templateDisplayNames;
        /// <summary>
        /// Same order as templateDisplayNames.
        /// </summary>
        public int[] templateIds;
        /// <summary>
        /// Upper bound on dynamic fields passed to the client with the template list.
        /// </summary>
        public int dynamicFieldLimit;
    }

    /// <summary>
    /// Tag rows follow the same positional layout as the other flat string holders in this file.
    /// </summary>
    [Serializable]
    public class TagData
    {
        /// <summary>
        /// Positions must stay fixed, since the client reads the tag id, display name and name by
        /// index.
        /// </summary>
        public string[] tagData; //Receives the data as {0] = Tag ID  [1] = Tag Display Name  [2] = Tag Name
        /// <summary>
        /// Filled only for the column picker; other tag listings may leave it null.
        /// </summary>
        public string[] tagDisplayNames; //Used for column picker
    }

    /// <summary>
    /// Combined field and template rows for building a search form, in the same formats as
    /// FieldData and TemplateData.
    /// </summary>
    [Serializable]
    public class SearchInfo
    {
        public string[] fieldData;
        public string[] templateData;
    }

    /// <summary>
    /// Wrapper class to represent the sort columns in the search results.
    /// </summary>
    [Serializable]
    public class SortColumn
    {
        /// <summary>
        /// Name should match the props or field name
        /// </summary>
        public string localizedName;
        /// <summary>
        /// Still have name for eventual localized use
        /// </summary>
        public string name;
    }

    /// <summary>
    /// This class holds the information needed to populate the search results listing.
    /// </summary>
    [Serializable]
    public class SearchResults
    {
        /// <summary>
        /// Relevant as is a SearchResults, or Search variables will be renamed between folder and search
        /// </summary>
        public string command; //folder,search
        /// <summary>
        /// Column order here sets the order the cells in each row are read in.
        /// </summary>
        public List<WebLinkControls.SearchListingColumn> columns; //column header information
        public List<WebLinkControls.ListingRow> results; //the listing
        /// <summary>
        /// When true, errMsg carries the text to show and the listing may be empty.
        /// </summary>
        public bool failed;
        /// <summary>
        /// Starts as an empty string so the client never receives null when no error is set.
        /// </summary>
        public string errMsg = ""; //error message for if the search failed
        /// <summary>
        /// Each pane defaults to the pinned display until a user setting overrides it.
        /// </summary>
        public DisplayType entryPropsDisplay = DisplayType.DISPLAY_PIN;
        public DisplayType contextHitDisplay = DisplayType.DISPLAY_PIN;
        public DisplayType metadataDisplay = DisplayType.DISPLAY_PIN;
        public DisplayType userSelectedFieldsDisplay = DisplayType.DISPLAY_PIN;
        public DisplayType thumbnailsDisplay = DisplayType.DISPLAY_PIN;
        /// <summary>
        /// All three list and empty-value options default to off.
        /// </summary>
        public bool showUserPropertiesAsList = false;
        public bool showMetadataAsList = false;
        public bool showEmptyUserProperties = false;
        /// <summary>
        /// Columns the listing is sorted by, with sortAscending applying to all of them.
        /// </summary>
        public WebLinkControls.SortColumn[] sortColumns;
        public bool sortAscending;
        /// <summary>
        /// Total number of hits, which can exceed the rows returned in results when the listing is
        /// paged.
        /// </summary>
        public Int32 hitCount;
        /// <summary>
        /// Names of the properties in the order the client shows them.
        /// </summary>
        public string[] propertiesOrder;
        public bool openIfOneResult; //if we should open the one result if there is one
        public bool showColumnPicker; //if this should show the column picker
        public bool displayRelevanceColumn; //if the search property list should display relevance
        /// <summary>
        /// Identifies the search on later requests, such as fetching further pages or context hits.
        /// </summary>
        public string searchUUID;
    }


}
