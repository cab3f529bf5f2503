using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Serialization;
using Cannoli.UniversalSettings;
using HexagonUpdater.DAL.Helpers;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.Models;
using HexagonUpdater.Models.AccessKeyLocker;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using NLog;

namespace HexagonUpdater.DAL.Services
{
    public class IoService
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        private readonly IHttpService _httpService;

        public IoService(IHttpService i_HttpService)
        {
            _httpService = i_HttpService;
        }

        /// <summary>
        /// Copies the remote file to its LocalLocation; false when that failed.
        /// </summary>
        public async Task<bool> Copy(DefaultRemoteFile i_File)
        {
            try
            {
                await _httpService.Download(i_File.Source, i_File.LocalLocation, CancellationToken.None);

                return true;
            }
            catch (Exception e)
            {
                Logger.Error(e, $"Could not copy ({i_File.Source})");

                return false;
            }
        }
    }

    public static class JsonService
    {
        public static T Deserialize<T>(DefaultRemoteFile i_File) => Deserialize<T>(i_File.LocalLocation);

        public static T Deserialize<T>(string i_Path) => JsonConvert.DeserializeObject<T>(File.ReadAllText(i_Path.WindowsToLocalPath()));

        public static void Serialize(object i_Value, string i_Path)
        {
            File.WriteAllText(i_Path.WindowsToLocalPath(), JsonConvert.SerializeObject(i_Value, Formatting.Indented));
        }

        public static bool IsValidJson(string i_Text)
        {
            try
            {
                JToken.Parse(i_Text);

                return true;
            }
            catch (JsonReaderException)
            {
                return false;
            }
        }
    }

    public static class XmlService
    {
        public static T Deserialize<T>(DefaultRemoteFile i_File)
        {
            using (var stream = File.OpenRead(i_File.LocalLocation))
            {
                return (T)new XmlSerializer(typeof(T)).Deserialize(stream);
            }
        }
    }

    /// <summary>
    /// The key ring loaded for this program.
    /// </summary>
    public static class AccessKeyLocker
    {
        public static AccessKey AccessKey { get; } = new AccessKey();
    }

    /// <summary>
    /// Keeps the key ring in AccessKeys.json under the user's application data. With the setting
    /// "EncrptKey" on, keys are stored encrypted.
    /// </summary>
    public static class AccessKeyService
    {
        private static string RingFile => "AccessKeys.json".ToAppDataFilename();

        public static void Load()
        {
            AccessKeyLocker.AccessKey.AccessKeys = File.Exists(RingFile)
                ? JsonService.Deserialize<AccessKey>(RingFile).AccessKeys ?? new List<string>()
                : new List<string>();
        }

        public static void Save(AccessKey i_Ring)
        {
            JsonService.Serialize(i_Ring, RingFile);
        }

        public static void AddEncodedKey(AccessKey i_Ring, string i_Key)
        {
            i_Ring.AccessKeys.Add(Settings.Get("EncrptKey", false) ? Encryption.Encrypt(i_Key) : i_Key);
        }

        public static void RemoveEncodedKey(AccessKey i_Ring, string i_StoredKey)
        {
            i_Ring.AccessKeys.Remove(i_StoredKey);
        }
    }
}
