using System;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;

namespace HexagonUpdater.DAL.Helpers
{
    /// <summary>
    /// Deterministic encryption of short texts such as access keys: the same text always gives the
    /// same cipher, so ciphers can be compared.
    /// </summary>
    public static class Encryption
    {
        // Marks a decrypted text as one this class encrypted.
        private const string c_Marker = "HU1:";
        private static readonly byte[] Key;
        private static readonly byte[] Iv;

        static Encryption()
        {
            using (var sha = SHA256.Create())
            {
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(typeof(Encryption).FullName));
                Key = hash;
                Iv = new byte[16];
                Array.Copy(sha.ComputeHash(hash), Iv, 16);
            }
        }

        public static string Encrypt(string i_Text)
        {
            using (var aes = Aes.Create())
            using (var encryptor = aes.CreateEncryptor(Key, Iv))
            {
                var bytes = Encoding.UTF8.GetBytes(c_Marker + i_Text);

                return Convert.ToBase64String(encryptor.TransformFinalBlock(bytes, 0, bytes.Length));
            }
        }

        /// <summary>
        /// The text i_Cipher was made from; empty for anything Encrypt did not make.
        /// </summary>
        public static string Decrypt(string i_Cipher)
        {
            try
            {
                var bytes = Convert.FromBase64String(i_Cipher ?? string.Empty);
                using (var aes = Aes.Create())
                using (var decryptor = aes.CreateDecryptor(Key, Iv))
                {
                    var text = Encoding.UTF8.GetString(decryptor.TransformFinalBlock(bytes, 0, bytes.Length));

                    return text.StartsWith(c_Marker, StringComparison.Ordinal) ? text.Substring(c_Marker.Length) : string.Empty;
                }
            }
            catch (Exception e) when (e is FormatException || e is CryptographicException || e is ArgumentException)
            {
                return string.Empty;
            }
        }
    }

    public static class AssemblyInfoHelper
    {
        /// <summary>
        /// The build configuration of the running program (such as "Release"); empty when unknown.
        /// </summary>
        public static string GetConfiguration()
        {
            var assembly = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();

            return assembly.GetCustomAttribute<AssemblyConfigurationAttribute>()?.Configuration ?? string.Empty;
        }
    }

    public static class RandomTimer
    {
        private static readonly Random Random = new Random();

        /// <summary>
        /// A random period between i_Min and i_Max minutes, in milliseconds.
        /// </summary>
        public static int Minutes(int i_Min, int i_Max)
        {
            lock (Random)
            {
                return (int)TimeSpan.FromMinutes(i_Min + Random.NextDouble() * (i_Max - i_Min)).TotalMilliseconds;
            }
        }
    }
}
