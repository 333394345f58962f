using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Text;

namespace Obnevio.WebAccess.WebStorage
{
    /// <summary>
    /// Helpers of persisted state: the binary form of stored objects, and session ids made safe
    /// for logs and storage names.
    /// </summary>
    public static class PersistentBase
    {
        /// <summary>
        /// The session id with every character other than a letter, a digit, '-' and '_' replaced
        /// by '_'. An ASP.NET session id comes back unchanged; "" for null.
        /// </summary>
        public static string SafeSessionId(string sessionId)
        {
            if (sessionId == null)
            {
                return "";
            }
            StringBuilder safe = new StringBuilder(sessionId.Length);
            foreach (char c in sessionId)
            {
                bool plain = (c >= 'a' && c <= 'z') || (c >= 'A' && c <= 'Z') || (c >= '0' && c <= '9') || c == '-' || c == '_';
                safe.Append(plain ? c : '_');
            }
            return safe.ToString();
        }

        /// <summary>
        /// The binary serialization of a [Serializable] object graph.
        /// </summary>
        public static byte[] Serialize(object value)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                new BinaryFormatter().Serialize(stream, value);
                return stream.ToArray();
            }
        }

        public static T Deserialize<T>(byte[] data)
        {
            using (MemoryStream stream = new MemoryStream(data))
            {
                return (T)new BinaryFormatter().Deserialize(stream);
            }
        }
    }
}
