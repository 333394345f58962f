using System;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
    internal class StreamWrapperHelper
    {
        const int ELECT_FILE_CHUNK = 1048576;

        /// <summary>
        /// Read the data in chunks. 
        /// </summary>
        public static void ReadChunk(IStream streamWrapper, long start, long end, Func<byte[], bool> func)
        {
            //end is inclusive. sum = end - start + 1
            long sum = end - start + 1;
            long offset = 0;
            //Chunk the temp data to the buffer.
            while (offset < sum)
            {
                // Each chunk is at most 1048576 bytes. For a range of 2500000 bytes the chunks are
                // 1048576, 1048576 and 402848.
                long len = Math.Min(ELECT_FILE_CHUNK, sum - offset);
                long myStart = start + offset;
                // myEnd is inclusive, matching the contract of IStream.Read.
                long myEnd = myStart + len - 1;
                byte[] temp = streamWrapper.Read(myStart, myEnd);
                // When the callback returns false the loop stops, so no more of the range is read.
                if (!func(temp))
                {
                    break;
                }
                offset += len;
            }
        }
    }
}
