using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace WLConfigUtility
{
    /// <summary>
    /// A WebLink configuration: its virtual directories, the default settings they inherit and the
    /// global settings. Stored passwords go through Encrypt/Decrypt (data-protection API).
    /// </summary>
    public abstract class IConfigurationData
    {
        private static readonly byte[] s_entropy = Encoding.UTF8.GetBytes("WLConfigUtility");

        public abstract List<WLVirtualDirectory> VirtualDirectories { get; set; }

        public abstract WLVirtualDirectory DefaultSettings { get; }

        public abstract GlobalSettings GlobalSettings { get; }

        public abstract bool TryGetWLVirtualDirectory(string name, out WLVirtualDirectory virtualDirectory);

        /// <summary>Writes the configuration to its store.</summary>
        public abstract void Save();

        /// <summary>Reloads the configuration from its store.</summary>
        public abstract void Refresh();

        /// <summary>Encrypts a password for storing (base64 of the protected bytes).</summary>
        public static string Encrypt(string plainText)
        {
            if (string.IsNullOrEmpty(plainText))
            {
                return plainText;
            }
            byte[] data = ProtectedData.Protect(Encoding.UTF8.GetBytes(plainText), s_entropy, DataProtectionScope.LocalMachine);
            return Convert.ToBase64String(data);
        }

        /// <summary>Decrypts a stored password written by Encrypt.</summary>
        public static string Decrypt(string cipherText)
        {
            if (string.IsNullOrEmpty(cipherText))
            {
                return cipherText;
            }
            byte[] data = ProtectedData.Unprotect(Convert.FromBase64String(cipherText), s_entropy, DataProtectionScope.LocalMachine);
            return Encoding.UTF8.GetString(data);
        }
    }
}
