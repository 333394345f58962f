/*
 * Counts how often each distinct value occurs in four system columns of a search result listing
 * and returns one Demographic per column, each holding value and count pairs. CollectDemographics
 * walks every row and column, skips DBNull cells, and sends the date column to the DateTime
 * Process overload and the other three to the string overload, each into its own dictionary. It
 * then turns the dictionaries into Demographic and DemoEntry objects in the column order of
 * demoFields.
 */
using System;
using System.Collections.Generic;
using Obnevio.RepositoryAccess;
using System.Web.UI.HtmlControls;
using System.Web.UI;
using System.Web.SessionState;
using System.Diagnostics;
using System.Resources;
using WLConfigUtility;

namespace WebLinkControls
{
    // Purpose : This class collects demographics data from the query listing
    internal class DataCollector
    {
        public List<Demographic> CollectDemographics(SearchResultListing listing)
        {
            // Order matters: index 0 must be the date column, and indices 1 to 3 map to counts[0]
            // to counts[2] in both loops below.
            SystemColumn[] demoFields = { SystemColumn.CreatedOn, SystemColumn.TemplateName, SystemColumn.Creator, SystemColumn.Comments };
            // date (date obly) mapped to count
            Dictionary<DateTime, int> dateCounts;
            Dictionary<string, int>[] counts;
            // initialize structures
            dateCounts = new Dictionary<DateTime, int>();
            counts = new Dictionary<string,int>[]{new Dictionary<string,int>(), new Dictionary<string,int>(), new Dictionary<string,int>()};

            // Rows are 1-based and run up to RowCount inclusive; an empty listing still yields
            // four Demographics with empty Values.
            for (int row = 1; row <= listing.RowCount; row++)
            {
                for (int i = 0; i < demoFields.Length; i++)
                {
                    SystemColumn field = demoFields[i];
                    object val = listing.GetDatum(row, field);
                    if (val is DBNull)
                        continue;
                    // The casts assume the date column holds DateTime and the others hold strings;
                    // any other type throws InvalidCastException.
                    if (i == 0)
                        Process((DateTime)val, dateCounts);
                    else
                        Process((string)val, counts[i - 1]);

                }
            }
            // convert to objects and return
            List<Demographic> ret;

            ret = new List<Demographic>();
            // date
            Demographic d;
            d = new Demographic();
            d.FieldName = SystemColumn.CreatedOn;
            foreach (KeyValuePair<DateTime, Int32> pair in dateCounts)
            {
                // Dates are formatted with the current culture's short date pattern, and entries
                // follow dictionary enumeration order, not sorted order.
                d.Values.Add(new DemoEntry() { Value = (pair.Key.ToShortDateString()), Count = pair.Value });
            }
            ret.Add(d);
            // strings
            for (int i = 1; i < 4; i++)
            {
                d = new Demographic();
                d.FieldName = demoFields[i];
                foreach (KeyValuePair<string, int> pair in counts[i - 1])
                {
                    d.Values.Add(new DemoEntry() { Value = pair.Key, Count = pair.Value });
                }
                ret.Add(d);
            }

            return ret;
        }
        void Process(DateTime val, Dictionary<DateTime, int> counts)
        {
            //increment top level values        
            int    count;
            // Dropping the time part groups by day, so entries created at 09:00 and 17:30 on the
            // same day give one entry with Count 2.
            val = val.Date;
            if (!counts.TryGetValue(val, out count))
                counts[val] = 1;
            else
                counts[val] = count + 1;
        }
        void Process(string val, Dictionary<string, int> counts)
        {
            //increment top level values        
            int count;
            // The default string comparer is case-sensitive, so "Report" and "report" are counted
            // separately.
            if (!counts.TryGetValue(val, out count))
                counts[val] = 1;
            else
                counts[val] = count + 1;
        }
    }
    // Purpose: stores summary demographics information. used for collection and serialization
    internal class Demographic
    {
        public SystemColumn FieldName;
        public readonly List<DemoEntry> Values = new List<DemoEntry>();
    }

    internal class DemoEntry
    {
        public string Value;
        public int Count;
    }

    [Serializable()]
    // for serializing refine arguments from postback
    internal class RefineArg
    {
        public SystemColumn FieldName;
        public string Value;
    }
}
