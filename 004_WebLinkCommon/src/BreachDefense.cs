using System.Security.Cryptography;

namespace WebLinkCommon
{
    /// <summary>
    /// Defence against compression side-channel attacks (BREACH) on JSON responses: a random
    /// amount of white space is added, so the compressed length no longer tells an attacker
    /// whether a guessed secret matched.
    /// </summary>
    public static class BreachDefense
    {
        private const int MAX_PADDING = 64;

        private static readonly RandomNumberGenerator s_random = RandomNumberGenerator.Create();

        /// <summary>
        /// The JSON text followed by 1 to MAX_PADDING spaces; a JSON parser ignores them.
        /// </summary>
        public static string ProtectJson(string json)
        {
            if (json == null)
            {
                return null;
            }
            byte[] value = new byte[1];
            lock (s_random)
            {
                s_random.GetBytes(value);
            }
            return json + new string(' ', 1 + value[0] % MAX_PADDING);
        }
    }
}
