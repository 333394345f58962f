/*
 * Plain data holders for documents, pages, email, PDF progress, annotations, rectangles and text
 * ranges, with public fields and no behavior. They are marked [Serializable] so instances can go
 * through .NET serialization.
 */
using System;

using Obj = Obnevio.RepositoryAccess;

namespace WebLinkControls
{
    /// <summary>
    /// Each field starts at its type default (0, false or null) until a caller sets it, because no
    /// constructor or initializer is present.
    /// </summary>
    [Serializable]
    public class DocumentPageInfo
    {
        public int pageNum;
        public int imageHeight;
        public int imageWidth;
        public int xdpi;
        public int ydpi;
        public int rotation;
        public bool empty;
        /// <summary>
        /// The page id is a long while the page number is an int, so the two are not
        /// interchangeable.
        /// </summary>
        public long pageId;
    }
    [Serializable]
    public class EmailInfo
    {
        public string from;
        public string received;
        public string to;
        public string cc;
        public string subject;
        public string body;
        public string error;
        public string truncated;
    }
    [Serializable]
    public class PDFProgress
    {
        public string errMsg;
        public bool success;
        public bool finished;
        public int completion;
    }
    [Serializable]
    public class BasicDocumentInfo
    {
        public string name;
        public int id;
        /// <summary>
        /// Binary serialization of BasicDocumentInfo succeeds only if MetaData and Obj.EntryType
        /// are serializable as well.
        /// </summary>
        public MetaData metadata;
        public string iconClass;
        public Obj.EntryType targetType;
        public int pageCount;
        /// <summary>
        /// Nothing here ties the length of pageInfos or thumbnailPaths to pageCount; callers must
        /// keep them consistent.
        /// </summary>
        public DocumentPageInfo[] pageInfos;
        public bool hasImagedPages;
        public string[] thumbnailPaths;
        public int parentId;
        public string edocUrl;
        public string extension;
        public string mediaMimeType;
        public string mediaHandlerUrl;
        public int linkTo;
    }
    [Serializable]
    public class AnnotationDisplayInfo
    {
        public int annType;
        public int annIndex;
        public int annTypeIndex; // used for comparison
        public int annId;
        public string annCreator;
        public string annCreated;
        public string annModified;
        public string annComments;
        public string annFileName;
        public string annFileSize;
        public long annFileSizeRaw; // in bytes
        public string annLinkRef;
        public string annCurrentText;
        public string annReason;
        public string annColor;
        public int annPosX;
        public int annPosY;
    }
    /// <summary>
    /// All four edges are plain ints with no ordering check, so Top may exceed Bottom if a caller
    /// sets it that way.
    /// </summary>
    [Serializable]
    public class RectangleInfo
    {
        public int Top;
        public int Bottom;
        public int Left;
        public int Right;
    }
    [Serializable]
    public class TextRangeInfo
    {
        public int docID;
        public int pageNum;
        public int startPos;
        public int endPos;
    }
}
