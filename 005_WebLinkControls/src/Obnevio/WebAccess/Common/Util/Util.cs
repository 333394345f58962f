/*
 * Defines column-layout data types and a per-user view that resolves them. XmlSingleColumnInfo
 * holds one column's kind, field name or system code, width and optional sort settings. The layout
 * classes group these columns for a single folder, all folders, the recycle bin, search, recent
 * items and named profiles. Most layouts can be built from an explicit list, from a legacy string
 * through ColumnHelpers.LegacyFormatToXmlSingleColumnList, or from WebLinkControls.Column objects.
 * XmlEffectiveColumnDisplayCollection reads a layout from the current user first, then from the
 * everyone collection, and for folders, recycle bin and search falls back to a default listing; it
 * writes only to the current user.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.Linq;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography;
using System.Web;
using System.Web.Script.Serialization;
using System.Web.UI;

using Obnevio.WebAccess.Common;

namespace Obnevio.WebAccess.Common.Util
{
  /// <summary>
  /// Which identifier is meaningful depends on ColumnDisplayStateType: Field columns use FieldName,
  /// and every other kind uses SystemColumnCode, as ToLegacyFormat shows.
  /// </summary>
  public class XmlSingleColumnInfo
  {
    public ColumnDisplayStateTypeEnum ColumnDisplayStateType;
    public string FieldName;
    public string SystemColumnCode;
    public int Width;
    /// <summary>
    /// A null SortPriority keeps the column out of XmlProfileDefinition.ColumnsSortedByPriority and
    /// its legacy string.
    /// </summary>
    public int? SortPriority;
    public ColumnDisplaySortOrderEnum? SortOrder;


    /// <summary>
    /// Leaves every field at its default: the enum at its zero value, the strings null, Width 0 and
    /// both sort fields null.
    /// </summary>
    public XmlSingleColumnInfo() { }

    /// <summary>
    /// SortPriority is always non-null here because its default argument is 0, so these columns
    /// take part in priority sorting, unlike columns built from WebLinkControls.Column.
    /// </summary>
    public XmlSingleColumnInfo(ColumnDisplayStateTypeEnum columnDisplayStateType, string fieldName, string systemColumnCode, int width,
                                    int sortPriority = 0, ColumnDisplaySortOrderEnum sortOrder = ColumnDisplaySortOrderEnum.Unspecified)
    {
      ColumnDisplayStateType = columnDisplayStateType;
      FieldName = fieldName;
      SystemColumnCode = systemColumnCode;
      Width = width;
      SortPriority = sortPriority;
      SortOrder = sortOrder;
    }

    /// <summary>
    /// Each case sets only one identifier, either SystemColumnCode or FieldName. An unrecognised
    /// column type leaves both null and sets the kind to Unspecified.
    /// </summary>
    public XmlSingleColumnInfo(WebLinkControls.Column col)
    {
      switch (col.Type)
      {
        case WebLinkControls.ColType.System:
          ColumnDisplayStateType = ColumnDisplayStateTypeEnum.System;
          SystemColumnCode = WebLinkControls.Column.Encode(col.SystemType);
          break;
        case WebLinkControls.ColType.RecycleBin:
          ColumnDisplayStateType = ColumnDisplayStateTypeEnum.RecycleBin;
          SystemColumnCode = WebLinkControls.Column.Encode(col.RecycleBinType);
          break;
        case WebLinkControls.ColType.UserDefined:
          ColumnDisplayStateType = ColumnDisplayStateTypeEnum.Field;
          FieldName = col.FieldName;
          break;
        default:
          ColumnDisplayStateType = ColumnDisplayStateTypeEnum.Unspecified;
          break;
      }
      Width = col.Width;
      // Columns built from control columns carry no sort settings, so profile priority sorting
      // skips them.
      SortPriority = null;
      SortOrder = null;
    }

    public XmlSingleColumnInfo(ColumnDisplaySerialization.InternalColumnState input)
    {
      ColumnDisplayStateType = input.ColumnDisplayStateType;
      FieldName = input.FieldName;
      SystemColumnCode = input.SystemColumnCode;
      Width = input.Width;
      // A sort value equal to its type's default is stored as null, so such a column drops out of
      // ColumnsSortedByPriority.
      SortOrder = input.SortOrder == default ? default(ColumnDisplaySortOrderEnum?) : input.SortOrder;
      SortPriority = input.SortPriority == default ? default(int?) : input.SortPriority;
    }

    /// <summary>
    /// A field-by-field copy is enough for a deep copy, because the strings are immutable and the
    /// rest are value types.
    /// </summary>
    public XmlSingleColumnInfo(XmlSingleColumnInfo inObj)
    {
      ColumnDisplayStateType = inObj.ColumnDisplayStateType;
      FieldName = inObj.FieldName;
      SystemColumnCode = inObj.SystemColumnCode;
      Width = inObj.Width;
      SortPriority = inObj.SortPriority;
      SortOrder = inObj.SortOrder;
    }

    /// <summary>
    /// Enforces value equality rather than reference equality. Needs to be compared manually since SequenceEqual uses Equals by default.
    /// The following rules must be met:
    ///   1. The ColumnDisplayStateType must be the same.
    ///   2. The FieldName must be the same.
    ///   3. The SystemColumnCode must be the same.
    ///   4. The Width must be the same.
    ///   5. The SortPriority must be the same.
    ///   6. The SortOrder must be the same.
    /// </summary>
    /// <param name="other"></param>
    /// <returns></returns>
    public bool Equals(XmlSingleColumnInfo other)
    {
      if (other == null)
        return false;

      // Static string.Equals treats two null names as equal. The nullable comparisons treat null
      // == null as true and null against a value as false.
      return (ColumnDisplayStateType == other.ColumnDisplayStateType && string.Equals(FieldName, other.FieldName) &&
        string.Equals(SystemColumnCode, other.SystemColumnCode) && Width == other.Width && SortPriority == other.SortPriority && SortOrder == other.SortOrder);
    }

    /// <summary>
    /// Width is kept but sort settings are not. For example, a Field column named Subject with
    /// width 120 gives F"Subject",120, and a system column gives Code,Width.
    /// </summary>
    public string ToLegacyFormat()
    {
      if (this.ColumnDisplayStateType == ColumnDisplayStateTypeEnum.Field)
      {
        return string.Format("F\"{0}\",{1}", FieldName, Width);
      }
      else
      {
        return string.Format("{0},{1}", SystemColumnCode, Width);
      }
    }

    /// <summary>
    /// SortPriority is not read, and the result has the enum member name where ToLegacyFormat has
    /// the width. A column with no SortOrder yields an empty string rather than null.
    /// </summary>
    public string ToLegacyMultiSortFormat()
    {
      if (SortOrder != null)
      {
        if (this.ColumnDisplayStateType == ColumnDisplayStateTypeEnum.Field)
        {
          return string.Format("F\"{0}\",{1}", FieldName, Enum.GetName(typeof(ColumnDisplaySortOrderEnum), SortOrder));
        }
        else
        {
          return string.Format("{0},{1}", SystemColumnCode, Enum.GetName(typeof(ColumnDisplaySortOrderEnum), SortOrder));
        }
      }
      else
        return "";
    } 
  } // end XmlSingleColumnInfo

  /// <summary>
  /// Column layout that applies to one folder, identified by FolderID.
  /// </summary>
  public class XmlUniqueFolderLayout
  {
    public int FolderID;
    public List<XmlSingleColumnInfo> Columns;

    /// <summary>
    /// The list is stored by reference, so later changes the caller makes to it show up in this
    /// layout.
    /// </summary>
    public XmlUniqueFolderLayout(int folderID, List<XmlSingleColumnInfo> columns)
    {
      FolderID = folderID;
      Columns = columns;
    }
    public XmlUniqueFolderLayout(int folderID, string oldFormat)
    {
      FolderID = folderID;
      Columns = ColumnHelpers.LegacyFormatToXmlSingleColumnList(oldFormat);
    }

    public XmlUniqueFolderLayout(int folderID, IEnumerable<WebLinkControls.Column> cols)
    {
      Columns = cols.Select(x => new XmlSingleColumnInfo(x)).ToList();
      FolderID = folderID;
    }

    public XmlUniqueFolderLayout(XmlUniqueFolderLayout inObj)
    {
      FolderID = inObj.FolderID;
      // Each column is copied, so editing the copy cannot change the source. A null source Columns
      // list makes Select throw.
      Columns = inObj.Columns.Select(x => new XmlSingleColumnInfo(x)).ToList();
    }

    /// <summary>
    /// This is an overload, not an override of object.Equals, and == is not overloaded. Code that
    /// uses object.Equals, == or the default equality comparer still compares references.
    /// </summary>
    public bool Equals(XmlUniqueFolderLayout other)
    {
      if (other == null)
        return false;

      // List items are compared pairwise with XmlSingleColumnInfo.Equals, so two lists of equal
      // but distinct column objects are equal. A null list equals only another null list.
      return (FolderID == other.FolderID && (ReferenceEquals(Columns, other.Columns) ||
        Columns != null && other.Columns != null && Columns.Count == other.Columns.Count &&
        Columns.Zip(other.Columns, (a, b) => a == null ? b == null : a.Equals(b)).All(x => x)));
    }
  } // end XmlUniqueFolderLayout

  /// <summary>
  /// Column layout shared by all folders; it carries no folder id.
  /// </summary>
  public class XmlAllFoldersLayout
  {
    public List<XmlSingleColumnInfo> Columns;

    public XmlAllFoldersLayout(List<XmlSingleColumnInfo> columns)
    {
      Columns = columns;
    }

    public XmlAllFoldersLayout(string legacyFormat)
    {
      Columns = ColumnHelpers.LegacyFormatToXmlSingleColumnList(legacyFormat);
    }

    public XmlAllFoldersLayout(XmlAllFoldersLayout inObj)
    {
      Columns = inObj.Columns.Select(x => new XmlSingleColumnInfo(x)).ToList();
    }

    public bool Equals(XmlRecycleBinLayout other)
    {
      if (other == null)
        return false;

      return ReferenceEquals(Columns, other.Columns) ||
        Columns != null && other.Columns != null && Columns.Count == other.Columns.Count &&
        Columns.Zip(other.Columns, (a, b) => a == null ? b == null : a.Equals(b)).All(x => x);
    }
  }// end XmlAllFoldersLayout

  /// <summary>
  /// Column layout for the recycle bin view.
  /// </summary>
  public class XmlRecycleBinLayout
  {
    public List<XmlSingleColumnInfo> Columns;

    public XmlRecycleBinLayout(List<XmlSingleColumnInfo> columns)
    {
      Columns = columns;
    }

    public XmlRecycleBinLayout(IEnumerable<WebLinkControls.Column> cols)
    {
      Columns = cols.Select(x => new XmlSingleColumnInfo(x)).ToList();
    }

    public XmlRecycleBinLayout(string legacyFormat)
    {
      Columns = ColumnHelpers.LegacyFormatToXmlSingleColumnList(legacyFormat);
    }

    public XmlRecycleBinLayout(XmlRecycleBinLayout inObj)
    {
      // Deep copy; a null Columns list on the source makes Select throw.
      Columns = inObj.Columns.Select(x => new XmlSingleColumnInfo(x)).ToList();
    }

    public bool Equals(XmlRecycleBinLayout other)
    {
      if (other == null)
        return false;

      return (ReferenceEquals(Columns, other.Columns) ||
        Columns != null && other.Columns != null && Columns.Count == other.Columns.Count &&
        Columns.Zip(other.Columns, (a, b) => a == null ? b == null : a.Equals(b)).All(x => x));
    }
  } // end XmlRecycleBinLayout

  /// <summary>
  /// Column layout for the search results view.
  /// </summary>
  public class XmlSearchLayout
  {
    public List<XmlSingleColumnInfo> Columns;

    public XmlSearchLayout()
    {
      Columns = new List<XmlSingleColumnInfo>();
    }

    public XmlSearchLayout(string oldFormat)
    {
      Columns = ColumnHelpers.LegacyFormatToXmlSingleColumnList(oldFormat);
    }

    /// <summary>
    /// A call with no arguments binds to the parameterless constructor, which C# prefers over one
    /// with omitted optional parameters, so Columns starts as an empty list. Columns is null only
    /// when null is passed explicitly as a typed list.
    /// </summary>
    public XmlSearchLayout(List<XmlSingleColumnInfo> columns = null)
    {
      Columns = columns;
    }

    public XmlSearchLayout(IEnumerable<WebLinkControls.Column> cols)
    {
      Columns = cols.Select(x => new XmlSingleColumnInfo(x)).ToList();
    }

    public XmlSearchLayout(XmlSearchLayout inObj)
    {
      Columns = inObj.Columns.Select(x => new XmlSingleColumnInfo(x)).ToList();
    }

    public bool Equals(XmlSearchLayout other)
    {
      if (other == null)
        return false;

      return (ReferenceEquals(Columns, other.Columns) ||
        Columns != null && other.Columns != null && Columns.Count == other.Columns.Count &&
        Columns.Zip(other.Columns, (a, b) => a == null ? b == null : a.Equals(b)).All(x => x));
    }
  }// end XmlSearchLayout

  /// <summary>
  /// Column layout for the recent items view.
  /// </summary>
  public class XmlRecentItemsLayout
  {
    public List<XmlSingleColumnInfo> Columns;

    public XmlRecentItemsLayout()
    {
      Columns = new List<XmlSingleColumnInfo>();
    }

    public XmlRecentItemsLayout(string oldFormat)
    {
      Columns = ColumnHelpers.LegacyFormatToXmlSingleColumnList(oldFormat);
    }

    /// <summary>
    /// As with XmlSearchLayout, a call with no arguments gets the parameterless constructor and an
    /// empty list, not null.
    /// </summary>
    public XmlRecentItemsLayout(List<XmlSingleColumnInfo> columns = null)
    {
      Columns = columns;
    }

    public XmlRecentItemsLayout(IEnumerable<WebLinkControls.Column> cols)
    {
      Columns = cols.Select(x => new XmlSingleColumnInfo(x)).ToList();
    }

    public XmlRecentItemsLayout(XmlRecentItemsLayout inObj)
    {
      Columns = inObj.Columns.Select(x => new XmlSingleColumnInfo(x)).ToList();
    }

    public bool Equals(XmlRecentItemsLayout other)
    {
      if (other == null)
        return false;

      return (ReferenceEquals(Columns, other.Columns) ||
        Columns != null && other.Columns != null && Columns.Count == other.Columns.Count &&
        Columns.Zip(other.Columns, (a, b) => a == null ? b == null : a.Equals(b)).All(x => x));
    }
  } // end XmlRecentItemsLayout


  /// <summary>
  /// Named column set whose columns can also carry multi-column sort settings.
  /// </summary>
  public class XmlProfileDefinition
  {
    public string Name;
    public List<XmlSingleColumnInfo> Columns;

    /// <summary>
    /// Both fields start null, so the sorting properties throw until Columns is assigned.
    /// </summary>
    public XmlProfileDefinition()
    {
      Name = null;
      Columns = null;
    }

    public XmlProfileDefinition(string name, string oldFormat)
    {
      Name = name;
      Columns = ColumnHelpers.LegacyFormatToXmlSingleColumnList(oldFormat);
    }

    public XmlProfileDefinition(string name, List<XmlSingleColumnInfo> columns)
    {
      Name = name;
      Columns = columns;
    }

    public XmlProfileDefinition(XmlProfileDefinition inObj)
    {
      Name = inObj.Name;
      Columns = inObj.Columns.Select(x => new XmlSingleColumnInfo(x)).ToList();
    }

    public bool Equals(XmlProfileDefinition other)
    {
      if (other == null)
        return false;

      // Names are compared with the string == operator, so two null names count as equal.
      return (Name == other.Name && (ReferenceEquals(Columns, other.Columns) ||
        Columns != null && other.Columns != null && Columns.Count == other.Columns.Count &&
        Columns.Zip(other.Columns, (a, b) => a == null ? b == null : a.Equals(b)).All(x => x)));
    }

    /// <summary>
    /// Columns with a null priority are dropped and the rest are ordered ascending. OrderBy is
    /// stable, so equal priorities keep list order. For example, priorities [2, null, 1] give the
    /// column with 1 first, then the one with 2.
    /// </summary>
    public List<XmlSingleColumnInfo> ColumnsSortedByPriority
    {
      get
      {
        return Columns.Where(x => x.SortPriority != null).OrderBy(x => x.SortPriority).ToList();
      }
    }

    public string ColumnsSortedByPriorityLegacyFormat
    {
      get
      {
        // Joins the sorted columns' multi-sort strings with semicolons. A column that has a
        // priority but no SortOrder adds an empty segment, so three such columns with the middle
        // one unordered give "a;;b".
        return string.Join(";", Columns.Where(x => x.SortPriority != null).OrderBy(x => x.SortPriority).Select(x => x.ToLegacyMultiSortFormat()).ToArray());
      }
    }
  } // end XmlProfileDefinition

  /// <summary>
  /// Resolves layouts for one user over a shared everyone collection. Getters return copies or
  /// fresh defaults, so changing a result does not change either stored collection.
  /// </summary>
  public class XmlEffectiveColumnDisplayCollection : IXmlColumnDisplayCollection
  {
    /// <summary>
    /// The only collection this class writes to and serializes.
    /// </summary>
    private XmlAllColumnDisplays CurrentUserCollection;
    /// <summary>
    /// Only read here, as the fallback when the current user has no layout of the requested kind.
    /// </summary>
    private XmlAllColumnDisplays EveryoneUserCollection;

    public XmlEffectiveColumnDisplayCollection(XmlAllColumnDisplays currentUserColumnDisplay, XmlAllColumnDisplays everyoneColumnDisplay)
    {
      if (currentUserColumnDisplay == null)
      {
        throw new ArgumentNullException("currentUserColumnDisplay");
      }
      if (everyoneColumnDisplay == null)
      {
        throw new ArgumentNullException("everyoneColumnDisplay");
      }
      CurrentUserCollection = currentUserColumnDisplay;
      EveryoneUserCollection = everyoneColumnDisplay;
    }

    public XmlUniqueFolderLayout GetFolderById(int id)
    {
      // The current user's layout wins. The everyone layout is used only when the user's lookup
      // returns null.
      XmlUniqueFolderLayout folderLayout =  CurrentUserCollection.GetFolderById(id) ?? EveryoneUserCollection.GetFolderById(id);

      if(folderLayout == null)
      {
        WebLinkControls.FolderColumnListing fdCol = new WebLinkControls.FolderColumnListing(id);
        // When neither collection has this folder, the default column list for the folder id is
        // used and converted to a layout with no sort settings.
        return new XmlUniqueFolderLayout(id, fdCol.GetDefaultList());
      }
      return new XmlUniqueFolderLayout(folderLayout);
    }
    public bool SetFolder(XmlUniqueFolderLayout value)
    {
      // The result comes straight from the current user's collection. The everyone collection is
      // never changed.
      return CurrentUserCollection.SetFolder(value);
    }

    public bool RemoveFolderById(int id)
    {
      return CurrentUserCollection.RemoveFolderById(id);
    }
    public XmlAllFoldersLayout GetAllFolders()
    {
      // When neither collection has an all-folders layout, this method returns null instead of a
      // default, so callers must handle null.
      XmlAllFoldersLayout allFolderLayout = CurrentUserCollection.AllFolders ?? EveryoneUserCollection.AllFolders;

      if(allFolderLayout == null)
      {
        WebLinkControls.BrowserColumnListing brCol =  new WebLinkControls.BrowserColumnListing();
        return null;
      }
      return new XmlAllFoldersLayout(allFolderLayout);
    }

    public void SetAllFolders(XmlAllFoldersLayout inVal)
    {
      // Stores the given object itself, not a copy, so later changes by the caller reach the
      // stored layout.
      CurrentUserCollection.AllFolders = inVal;
    }

    public XmlRecycleBinLayout GetRecycleBin()
    {
      XmlRecycleBinLayout recycleBinLayout = CurrentUserCollection.RecycleBin ?? EveryoneUserCollection.RecycleBin;

      if(recycleBinLayout == null)
      {
        WebLinkControls.RecycleBinColumnListing binCol = new WebLinkControls.RecycleBinColumnListing();
        // Default recycle bin columns, used when neither collection defines a recycle bin layout.
        return new XmlRecycleBinLayout(binCol.GetDefaultList());
      }
      return new XmlRecycleBinLayout(recycleBinLayout);
    }
    public void SetRecycleBin(XmlRecycleBinLayout inVal)
    {
      CurrentUserCollection.RecycleBin = inVal;
    }
    public XmlSearchLayout GetSearch()
    {
      XmlSearchLayout searchLayout = CurrentUserCollection.Search ?? EveryoneUserCollection.Search;

      if(searchLayout == null)
      {
        WebLinkControls.SearchColumnListing searchCol = new WebLinkControls.SearchColumnListing();
        // Default search columns, used when neither collection defines a search layout.
        return new XmlSearchLayout(searchCol.GetDefaultList());
      }
      return new XmlSearchLayout(searchLayout);
    }
    public void SetSearch(XmlSearchLayout inVal)
    {
      // Stores the given object by reference in the current user's collection.
      CurrentUserCollection.Search = inVal;
    }

    public string ToUserAttributeString()
    {
      // Only the current user's collection is serialized. Layouts inherited from the everyone
      // collection or taken from defaults are not included.
      return CurrentUserCollection.ToUserAttributeString();
    }

  }
}
