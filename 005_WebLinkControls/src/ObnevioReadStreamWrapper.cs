/*
 * Adapts a repository read-stream delegate to IStream so range serving can fetch inclusive byte
 * ranges. The length is supplied by the caller rather than measured.
 */
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
    public class ObnevioReadStreamWrapper : IStream
    {
        long m_length;
        object m_lockObject;
        ReadStreamDelegate m_readStreamDelegate;

        public ObnevioReadStreamWrapper(ReadStreamDelegate readStreamDelegate, object lockObject, long length)
        {
            m_readStreamDelegate = readStreamDelegate;
            m_lockObject = lockObject;
            m_length = length;
        }

        /// <inheritdoc/>
        /// <remarks>
        /// End is inclusive. e.g. sum=end-start+1.
        /// </remarks> 
        public byte[] Read(long start, long end)
        {
            byte[] temp = new byte[end - start + 1];
            // Each call opens a new stream for exactly the requested StreamRange, discards the
            // delegate's out value and disposes the stream after one Read into the buffer.
            using (ObnevioReadStream stream = m_readStreamDelegate(new StreamRange(start, end), out _)) {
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
