/*
 * Reads byte ranges from a file on disk for the range-serving code. The length is taken once when
 * the wrapper is built, and the file is opened again for each Read.
 */
using System.IO;

namespace WebLinkControls
{
    public class FileStreamWrapper : IStream
    {
        string m_physicalPath;
        long m_length;

        public FileStreamWrapper(string physicalPath)
        {
            m_physicalPath = physicalPath;
            m_length = new FileInfo(physicalPath).Length;
        }

        /// <summary>
        /// End is inclusive, so Read(0, 9) returns a 10-byte array.
        /// </summary>
        public byte[] Read(long start, long end)
        {
            byte[] temp = new byte[end - start + 1];
            using (Stream stream = File.OpenRead(m_physicalPath)) { 
                stream.Seek(start, SeekOrigin.Begin);
                stream.Read(temp, 0, temp.Length);
            }
            return temp;
        }

        /// <inheritdoc/>
        public long DataLength
        {
            get { return m_length; }
        }
    }
}
