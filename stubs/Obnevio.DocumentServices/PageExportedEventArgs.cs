// Stand-in for the document export SDK's PageExportedEventArgs: progress of a multi-page export.
using System;

namespace Obnevio.DocumentServices
{
    public class PageExportedEventArgs : EventArgs
    {
        public PageExportedEventArgs(int pageIndex, int pageCount)
        {
            PageIndex = pageIndex;
            PageCount = pageCount;
        }

        /// <summary>How many pages have been exported so far.</summary>
        public int PageIndex { get; private set; }

        /// <summary>How many pages the export has in all.</summary>
        public int PageCount { get; private set; }

        /// <summary>Set by a handler to stop the export after this page.</summary>
        public bool StopProcessing { get; set; }
    }
}
