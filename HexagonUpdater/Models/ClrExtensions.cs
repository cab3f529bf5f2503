using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace HexagonUpdater.Models
{
    /// <summary>
    /// The program's data folders, the download cache and string helpers used across the program.
    /// </summary>
    public static class ClrExtensions
    {
        private const string c_Folder = "HexagonUpdater";

        private static readonly ProductStates[] BusyStates =
        {
            ProductStates.Downloading, ProductStates.Scheduled_For_Install, ProductStates.Installing, ProductStates.Uninstalling
        };

        /// <summary>
        /// Folder of downloaded installers; by default under the user's local data.
        /// </summary>
        public static string DownloadCacheLocation { get; set; } =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), c_Folder, "DownloadCache");

        /// <summary>
        /// Path of i_Name under the user's (roaming) application data; its folder is created.
        /// </summary>
        public static string ToAppDataFilename(this string i_Name) => InFolder(Environment.SpecialFolder.ApplicationData, i_Name);

        /// <summary>
        /// Path of i_Name under the user's local data, where downloaded catalog files are kept.
        /// </summary>
        public static string ToUserDataFilename(this string i_Name) => InFolder(Environment.SpecialFolder.LocalApplicationData, i_Name);

        public static string ToDownloadCache()
        {
            Directory.CreateDirectory(DownloadCacheLocation);

            return DownloadCacheLocation;
        }

        private static string InFolder(Environment.SpecialFolder i_Folder, string i_Name)
        {
            var path = Path.Combine(Environment.GetFolderPath(i_Folder), c_Folder, i_Name.WindowsToLocalPath());
            Directory.CreateDirectory(Path.GetDirectoryName(path));

            return path;
        }

        /// <summary>
        /// Names written with '\' (as the program does) are mapped to this system's separator.
        /// </summary>
        internal static string WindowsToLocalPath(this string i_Path) => i_Path?.Replace('\\', Path.DirectorySeparatorChar);

        public static bool IsNullOrEmpty(this string i_Str) => string.IsNullOrEmpty(i_Str);

        public static bool IsNotNullOrEmpty(this string i_Str) => !string.IsNullOrEmpty(i_Str);

        /// <summary>
        /// True for an absolute http or https address.
        /// </summary>
        public static bool IsUrl(this string i_Str) =>
            Uri.TryCreate(i_Str, UriKind.Absolute, out var uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);

        /// <summary>
        /// Replaces {Culture.LongName} with the UI culture's name (such as en-US) and expands
        /// %environment% variables.
        /// </summary>
        public static string DeTokenize(this string i_Str)
        {
            if (i_Str == null)
            {
                return null;
            }

            return Environment.ExpandEnvironmentVariables(i_Str.Replace("{Culture.LongName}", CultureInfo.CurrentUICulture.Name));
        }

        /// <summary>
        /// A package identity made fit for a settings key: letters, digits, '-', '_' and '.' stay,
        /// anything else becomes '_'.
        /// </summary>
        public static string NormalizeForKey(this string i_Str)
        {
            var sb = new StringBuilder();
            foreach (var c in i_Str ?? string.Empty)
            {
                sb.Append(char.IsLetterOrDigit(c) || c == '-' || c == '_' || c == '.' ? c : '_');
            }

            return sb.ToString();
        }

        /// <summary>
        /// The version with all four parts, so that 1.2 and 1.2.0.0 compare equal.
        /// </summary>
        internal static Version Normalize(this Version i_Version) =>
            i_Version == null ? null : new Version(i_Version.Major, i_Version.Minor, Math.Max(i_Version.Build, 0), Math.Max(i_Version.Revision, 0));

        public static string WinToUnix(this string i_Str) => i_Str?.Replace('\\', '/');

        /// <summary>
        /// True while any package of the products downloads, waits for or runs an install or
        /// an uninstall.
        /// </summary>
        public static bool IsBusy(this IEnumerable<ProductRemote> i_Products) =>
            i_Products != null && i_Products.Any(i_P => i_P.Packages.Any(i_X => BusyStates.Contains(i_X.State)));

        /// <summary>
        /// Keeps the download the exception is about in its Data, for the log.
        /// </summary>
        public static void AppendDownloadInfo(this Exception i_Exception, global::Models.DownloadInfo i_DownloadInfo)
        {
            i_Exception.Data["DownloadInfo"] = i_DownloadInfo?.ToString();
        }

        public static string GetValueOrDefault(this IDictionary<string, string> i_Dictionary, string i_Key, string i_Default) =>
            i_Dictionary != null && i_Dictionary.TryGetValue(i_Key, out var value) ? value : i_Default;
    }
}
