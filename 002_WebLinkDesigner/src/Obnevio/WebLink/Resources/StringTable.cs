/*
 * Looks up localized UI strings from one lazily created ResourceManager and replaces the
 * $productName token in each value with the configured product name. GetString returns a single
 * value, or the key itself when nothing usable is found, so callers get displayable text.
 * GetAllStrings flattens a culture and all its parents into one dictionary, and the most specific
 * culture's value wins for each key.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Resources;
using System.Threading;
using System.Web;
using System.Web.Script.Serialization;
using WLConfigUtility;

namespace Obnevio.WebLink.Resources
{
    public static class StringTable
    {
        private static ResourceManager _WLStringsResourceManager = null;
        /// <summary>
        /// Created on first use and then reused by every lookup; the base name and the executing
        /// assembly decide which embedded resources are read.
        /// </summary>
        static ResourceManager WLStringsResourceManager
        {
            get
            {
                if (_WLStringsResourceManager == null)
                {
                    _WLStringsResourceManager = new ResourceManager("WLWebDesigner.Strings", Assembly.GetExecutingAssembly());
                }
                return _WLStringsResourceManager;
            }
        }

        public static string GetString(string resourceId)
        {
            return GetString(resourceId, Thread.CurrentThread.CurrentUICulture);
        }
        public static string GetString(string resourceId, string language)
        {
            // CultureInfo.GetCultureInfo throws CultureNotFoundException for a name it does not
            // recognize, so an unknown language fails here instead of falling back.
            return GetString(resourceId, CultureInfo.GetCultureInfo(language));
        }
        public static string GetString(string resourceId, CultureInfo cultureInfo)
        {
            //
            // Extends ResourceManager.GetString to force fall back to non-targeted culture strings if it isn't found
            //

            string retVal;

            // ResourceManager.GetString means a key missing from the requested culture falls
            // back to the parent and then the neutral strings.
            retVal = WLStringsResourceManager.GetString(resourceId, cultureInfo);
            if (retVal != null)
            {
                retVal = retVal.Replace("$productName", WLConfigHelper.ProductName);
            }

            // A null result and a resource stored as an empty string both return the key, so a
            // missing entry shows as its ID.
            if (string.IsNullOrEmpty(retVal))
            {
                return resourceId;
            }

            return retVal;
        }

        public static Dictionary<string, string> GetAllStrings(CultureInfo cultureInfo)
        {
            Dictionary<string, string> retVal = new Dictionary<string, string>();
            // Resolve the resource set for the current culture.
            ResourceSet currentResourceSet =
                WLStringsResourceManager.GetResourceSet(cultureInfo, true, true);
            string productName = WLConfigHelper.ProductName;

            // Enumerate and add each key/value pair.
            foreach (System.Collections.DictionaryEntry entry in currentResourceSet)
            {
                string value = entry.Value.ToString();
                value = value.Replace("$productName", productName);
                retVal.Add(entry.Key.ToString(), value.ToString());
            }

            // Add keys that are only present in the parent or neutral strings.
            for (CultureInfo parent = cultureInfo.Parent; ; parent = parent.Parent)
            {
                // With tryParents set, a culture that has no resources of its own yields its
                // parent's set, so the same keys may be visited twice; ContainsKey keeps the
                // first, most specific value. For fr-CA the walk visits fr and then the invariant
                // culture, and then it stops.
                ResourceSet parentSet = WLStringsResourceManager.GetResourceSet(parent, true, true);
                if (parentSet != null)
                {
                    foreach (System.Collections.DictionaryEntry parentEntry in parentSet)
                    {
                        string key = parentEntry.Key.ToString();
                        if (!retVal.ContainsKey(key))
                        {
                            retVal.Add(key, parentEntry.Value.ToString().Replace("$productName", productName));
                        }
                    }
                }
                // The invariant culture is its own parent, so this check is what ends the loop;
                // when the caller passes the invariant culture, one pass over it runs and then the
                // loop stops.
                if (parent.Equals(CultureInfo.InvariantCulture))
                {
                    break;
                }
            }

            return retVal;
        }
    }
}
