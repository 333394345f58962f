/*
 * Copies a stream to an HTTP response in chunks of chunkSize bytes, flushing after each chunk and
 * stopping once the client disconnects.
 */
using System.IO;
using System.Linq;
using System.Web;

namespace Util
{
    public class HttpResponseHelper
    {
        public static void WriteStreamToResponse(Stream stream, HttpResponse response, int chunkSize)
        {
            byte[] temp = new byte[chunkSize];
            int bytesRead = stream.Read(temp, 0, chunkSize);
            while (bytesRead > 0)
            {
                // Take sends only the bytes just read, so a final 10-byte read from a 4096-byte
                // buffer sends 10 bytes.
                response.BinaryWrite(temp.Take(bytesRead).ToArray());
                if (!response.IsClientConnected)
                {
                    break;
                }
                response.Flush();
                bytesRead = stream.Read(temp, 0, chunkSize);
            }
        }
    }
}
