using System;
using System.Collections.Generic;
using System.Linq;
using HexagonUpdater.DAL.Helpers;

namespace HexagonUpdater.Models.AccessKeyLocker
{
    /// <summary>
    /// The key ring: the access keys the user added, each kept as entered or encrypted.
    /// </summary>
    public class AccessKey
    {
        public List<string> AccessKeys { get; set; } = new List<string>();

        /// <summary>
        /// True when the loaded ring holds the key whose encrypted form is i_EncryptedKey.
        /// </summary>
        public static bool CanAccess(string i_EncryptedKey)
        {
            var key = Encryption.Decrypt(i_EncryptedKey);

            return key.IsNotNullOrEmpty() && DAL.Services.AccessKeyLocker.AccessKey.PlainKeys.Contains(key);
        }

        /// <summary>
        /// The ring's keys as entered.
        /// </summary>
        internal IEnumerable<string> PlainKeys => AccessKeys.Select(Plain).ToList();

        /// <summary>
        /// The key as entered, whether it is stored encrypted or not.
        /// </summary>
        internal static string Plain(string i_StoredKey)
        {
            var key = Encryption.Decrypt(i_StoredKey);

            return key.IsNullOrEmpty() ? i_StoredKey : key;
        }
    }
}
