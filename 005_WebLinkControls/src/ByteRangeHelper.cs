/*
 * Answers HTTP byte-range requests: SendRequestedRanges parses the Range header with ParseRange,
 * sorts and merges the pieces with MergeRanges, and checks them against the stream length. It then
 * writes a 416, a single-part 206 or a multipart/byteranges 206 response. Bytes come from an
 * IStream through StreamWrapperHelper.ReadChunk, and each chunk is flushed to the client as soon
 * as it is read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;

namespace WebLinkControls
{
    internal class ByteRangeHelper
    {

        const int ELECT_FILE_CHUNK = 1048576;

        const string BOUNDARY = "<q1w2e3r4t5y6u7i8o9p0zaxscdvfbgnhmjklkl>";

        /// <summary>
        /// Returns false when the header yields no ranges, and nothing has been written at that
        /// point; returns true once a 416 or 206 response is produced. With 1000 bytes,
        /// "bytes=0-99,50-199" merges to one part with Content-Range bytes 0-199/1000 and
        /// Content-Length 200.
        /// </summary>
        public bool SendRequestedRanges(string range, IStream streamWrapper, string contentType, HttpResponse Response)
        {
            //Parse the ranges.
            long totalSize = streamWrapper.DataLength;
            // CR and LF are stripped because contentType goes into header lines, where either
            // would end the line early.
            contentType = contentType.Replace("\r", "").Replace("\n", "");
            List<Range> cleanRanges = MergeRanges(ParseRange(range, totalSize));
            if (cleanRanges == null || cleanRanges.Count == 0)
            { 
                return false; 
            }
            // A Start below zero comes from an over-long suffix (length 100, "-150" gives -50); a
            // single bad range rejects the whole request.
            if (cleanRanges.Count(r => r.Start < 0 || r.End + 1 > totalSize || r.End < r.Start) > 0)
            {
                Response.StatusCode = 416;
                Response.AppendHeader("Content-Range", string.Format("bytes */{0}", totalSize));
                return true;
            }
            Response.StatusCode = 206;
            Response.AddHeader("Accept-Ranges", "bytes");
            if (cleanRanges.Count == 1)
            {
                //Handle a single request.
                Range r = cleanRanges[0];
                Response.AppendHeader("Content-Range", string.Format("bytes {0}-{1}/{2}", r.Start, r.End, totalSize));
                Response.ContentType = contentType;
                Response.AddHeader("Content-Length", (r.End - r.Start + 1).ToString());
            }
            else
            {
                //Handle multiple requests, tell the browser the content type is multipart.
                Response.ContentType = "multipart/byteranges; boundary=" + BOUNDARY;
            }
            // Unbuffered output lets each flushed chunk go out as soon as it is read.
            Response.BufferOutput = false;
            foreach (Range r in cleanRanges)
            {
                //For multiple requests, write the boundary and header of each content.
                if (cleanRanges.Count != 1)
                {
                    Response.Write("--" + BOUNDARY + "\r\n");
                    Response.Write("Content-Type: " + contentType + "\r\n");
                    Response.Write(string.Format("Content-Range: bytes {0}-{1}/{2}\r\n\r\n", r.Start, r.End, totalSize));
                }
                // Returning false on disconnect stops ReadChunk before the rest of the range is
                // read.
                StreamWrapperHelper.ReadChunk(streamWrapper, r.Start, r.End, delegate(byte[] data)
                {
                    //check the connection.
                    if (!Response.IsClientConnected)
                        return false;
                    //Write the stream to output.
                    Response.OutputStream.Write(data, 0, data.Length);
                    Response.OutputStream.Flush();
                    return true;
                });
                // Each part is followed by a line break, which belongs to the next boundary or the
                // closing boundary.
                if (cleanRanges.Count != 1)
                    Response.Write("\r\n");
            }
            if (cleanRanges.Count != 1)
            {
                //For multiple requests, write the end boundary.
                Response.Write("--" + BOUNDARY + "--" + "\r\n");
            }
            return true;
        }

        /// <summary>
        /// Sorts by Start and joins ranges that overlap or touch, so 0-99, 150-199, 100-120 becomes
        /// 0-120, 150-199. A null list, a one-item list or any list holding a reversed range is
        /// returned as is, so the caller can still reject the reversed one. Merged entries are new
        /// objects, so widening End leaves the input intact.
        /// </summary>
        private static List<Range> MergeRanges(List<Range> ranges)
        {
            if(ranges == null || ranges.Count == 1)
                return ranges;
            if (ranges.Any(r => r.End < r.Start))
                return ranges;
            List<Range> cleanRanges = new List<Range>();
            foreach (Range r in ranges.OrderBy(x => x.Start))
            {
                Range last = cleanRanges.Count > 0 ? cleanRanges[cleanRanges.Count - 1] : null;
                if (last != null && r.Start <= last.End + 1)
                {
                    if (r.End > last.End)
                        last.End = r.End;
                }
                else
                {
                    cleanRanges.Add(new Range { Start = r.Start, End = r.End });
                }
            }
            return cleanRanges;
        }

        /// <summary>
        /// Skips the first six characters without checking them, so "bytes=0-99" is read as "0-99".
        /// A single piece that is not exactly one numeric pair makes the whole result null. With
        /// length 1000, "500-" gives 500-999 and "-200" gives 800-999.
        /// </summary>
        private static List<Range> ParseRange(string range, long length)
        {
            List<Range> ranges = new List<Range>();
            //byte=
            if (range == null || range.Length < 6)
                return null;
            range = range.Substring(6);
            foreach (string r in range.Split(new char[] { ',' }))
            {
                string[] p = r.Split(new char[] { '-' });
                if (p.Length != 2)
                    return null; //ignore it.
                long start, end;
                if (r.StartsWith("-"))
                {
                    long suffix;
                    if (!long.TryParse(p[1], out suffix))
                        return null; //ignore it.
                    start = length - suffix;
                    end = length - 1;
                }
                else if (r.EndsWith("-"))
                {
                    if (!long.TryParse(p[0], out start))
                        return null; //ignore it.
                    end = length - 1;
                }
                else
                {
                    if (!long.TryParse(p[0], out start) || !long.TryParse(p[1], out end))
                        return null; //ignore it.
                }
                ranges.Add(new Range { Start = start, End = end });
            }
            return ranges;
        }

        /// <summary>
        /// Returns false only when the browser name contains Firefox and the major version is 3; a
        /// null browser name gets true.
        /// </summary>
        internal static bool CanAcceptRanges(HttpBrowserCapabilities browser)
        {
            if (browser.Browser != null && browser.Browser.Contains("Firefox") && browser.MajorVersion == 3)
                return false;
            return true;
        }
    }

    /// <summary>
    /// End is inclusive, so a range spans End - Start + 1 bytes, and MergeRanges widens End in
    /// place.
    /// </summary>
    internal class Range
    {
        public long Start { get; set; }

        public long End { get; set; }
    }
}
