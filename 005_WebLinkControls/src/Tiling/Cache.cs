/*
 * Defines CacheKey, which identifies a rendered page image by repository, page, scale, rotation,
 * search, annotation flag and output format, and CacheEntry, which pairs such a key with a file on
 * disk. Equality, hashing and ordering of keys all rest on the same set of fields, and CacheTime
 * is left out of all three, so two keys that differ only in time count as the same key. A
 * CacheEntry owns its file and deletes it when disposed or finalized.
 */
using Obnevio.DocumentServices;
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Web;
using WLConfigUtility;
using System.Security.Cryptography;
using System.Web.Caching;
using WebLinkCommon;
using Amazon.DynamoDBv2.Model;
using Amazon.DynamoDBv2;
using WebLinkControls.HttpHandlers;

namespace WebLinkControls.Tiling
{
    [Serializable]
    struct CacheKey : IComparable<CacheKey>
    {
        public readonly string ReposName;
        public readonly string PageGuid;
        public readonly Int32 Scale;
        public readonly Int32 Rotation;
        public readonly DateTime CacheTime;
        public readonly string SearchGuid;
        public readonly bool ShowAnn;
        public readonly DocumentPageFormat DocumentFormat;

        public CacheKey(string reposName, string pageGuid, int scale, int rotation, DateTime lastModified, string search, bool showAnn
            , DocumentPageFormat docFormat)
        {
            ReposName = reposName;
            PageGuid = pageGuid;
            Scale = scale;
            Rotation = rotation;
            CacheTime = lastModified;
            // An empty search is stored as null, so keys built with "" and with null compare and
            // hash the same.
            SearchGuid = (string.IsNullOrEmpty(search)) ? null : search;
            ShowAnn = showAnn;
            DocumentFormat = docFormat;
        }

        public override string ToString()
        {
            // Serializes every public field to JSON, including CacheTime, which plays no part in
            // equality.
            return new System.Web.Script.Serialization.JavaScriptSerializer().Serialize(this);
        }

        public override bool Equals(object obj)
        {
            return Equals((CacheKey)obj);
        }

        public bool Equals(CacheKey other)
        {
            return CompareTo(other) == 0;
        }

        public override int GetHashCode()
        {
            string searchGUID = (this.SearchGuid == null) ? "" : this.SearchGuid;

            // XORs the same fields that CompareTo checks, leaving out CacheTime, so keys that are
            // equal always hash the same.
            return this.Scale.GetHashCode()
                    ^ this.PageGuid.GetHashCode()
                    ^ this.ReposName.GetHashCode()
                    ^ searchGUID.GetHashCode()
                    ^ this.DocumentFormat.GetHashCode()
                    ^ this.ShowAnn.GetHashCode()
                    ^ this.Rotation.GetHashCode();
        }

        public int CompareTo(CacheKey other)
        {
            // Fields are compared in a fixed order: PageGuid, Scale, ReposName, SearchGuid,
            // ShowAnn, DocumentFormat, Rotation. The first difference decides the result, and
            // string.Compare ranks a null SearchGuid below any string.
            int result = PageGuid.CompareTo(other.PageGuid);

            if (result == 0) { result = Scale.CompareTo(other.Scale); }
            if (result == 0) { result = ReposName.CompareTo(other.ReposName); }
            if (result == 0) { result = string.Compare(SearchGuid, other.SearchGuid); }
            if (result == 0) { result = ShowAnn.CompareTo(other.ShowAnn); }
            if (result == 0) { result = DocumentFormat.CompareTo(other.DocumentFormat); }
            if (result == 0) { result = Rotation.CompareTo(other.Rotation); }
            return result;
        }

        /**
        * Indicates of the Cache key is associated with an image that is of the same document but different 
        * scale levels and export options. This is used to determine if a tiling export can re-use
        * tiles requested by the client that were cached for a previous tiling export.
        **/
        public bool isCompatibleSameDocumentExport(CacheKey other)
        {
            bool matchFound = false;

            matchFound = (this.PageGuid.CompareTo(other.PageGuid) == 0);
            if (matchFound) matchFound = (this.ReposName.CompareTo(other.ReposName) == 0);
            if (matchFound) matchFound = (string.Compare(this.SearchGuid, other.SearchGuid) == 0);
            if (matchFound) matchFound = (this.ShowAnn.CompareTo(other.ShowAnn) == 0);
            // Unlike CompareTo, this ignores DocumentFormat and only needs this scale to be at
            // least the other's. For example, a scale of 200 matches another key at 100, but a
            // scale of 100 does not match one at 200.
            if (matchFound) matchFound = (this.Scale >= other.Scale);
            if (matchFound) matchFound = (this.Rotation.CompareTo(other.Rotation) == 0);

            return matchFound;
        }
    }

    [Serializable]
    class CacheEntry : IDisposable
    {
        public readonly CacheKey Key;
        public readonly string FileName;

        public CacheEntry(CacheKey key, string fileName)
        {
            Key = key;
            FileName = fileName;
        }
                
        public void Dispose()
        {
            try
            {
                // Errors from the delete are ignored, so neither a repeat call nor the finalizer
                // can throw.
                File.Delete(FileName);
            }
            catch (Exception) { }
        }

        ~CacheEntry()
        {
            // The file is deleted when an undisposed entry is collected. GC.SuppressFinalize is
            // never called, so the delete can run again after an explicit Dispose.
            Dispose();
        }

    }

}
