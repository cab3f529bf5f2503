using System;
using System.Collections.Generic;
using System.Linq;

namespace HexagonUpdater.Models
{
    /// <summary>
    /// Evaluates one prerequisite against the installed package and the packages available.
    /// </summary>
    public class PackageVersionRangeService
    {
        public PackageVersionRangeService(AppPackage i_LatestInstalled, IEnumerable<AppPackage> i_Available, PreReqFile i_File)
        {
            var installed = i_LatestInstalled?.InstalledVersion;
            var inRange = i_Available.Where(i_X => InRange(i_X.DownloadInfo.Version, i_File.Version))
                                     .OrderBy(i_X => i_X.DownloadInfo.Version)
                                     .ToList();

            IsSatisfied = installed != null && InRange(installed, i_File.Version);
            ConditionsMet = installed != null && (i_File.Conditions ?? new List<string>()).All(i_X => InRange(installed, i_X));
            VersionNotFound = !inRange.Any();
            Package = IsSatisfied ? i_LatestInstalled : null;
            RequiredPackage = IsSatisfied ? null : inRange.FirstOrDefault();
            RecommendedPackage = inRange.LastOrDefault(i_X => installed == null || i_X.DownloadInfo.Version > installed);
        }

        /// <summary>
        /// The installed version lies in the range.
        /// </summary>
        public bool IsSatisfied { get; }

        /// <summary>
        /// The installed version meets every condition (true when there are none).
        /// </summary>
        public bool ConditionsMet { get; }

        /// <summary>
        /// No available package offers a version in the range.
        /// </summary>
        public bool VersionNotFound { get; }

        /// <summary>
        /// The lowest available package in the range, when the installed one does not satisfy.
        /// </summary>
        public AppPackage RequiredPackage { get; }

        /// <summary>
        /// The newest available package in the range that is newer than the installed one.
        /// </summary>
        public AppPackage RecommendedPackage { get; }

        /// <summary>
        /// The installed package that satisfies the range.
        /// </summary>
        public AppPackage Package { get; }

        /// <summary>
        /// True when i_Version lies in i_Range; an empty range holds every version.
        /// </summary>
        public static bool InRange(Version i_Version, string i_Range)
        {
            if (i_Version == null)
            {
                return false;
            }

            var range = i_Range?.Trim();
            if (range.IsNullOrEmpty())
            {
                return true;
            }

            var version = i_Version.Normalize();
            if (range[0] != '[' && range[0] != '(')
            {
                return version >= ParseVersion(range);
            }

            var bounds = range.Substring(1, range.Length - 2).Split(',');
            if (bounds.Length == 1)
            {
                return version == ParseVersion(bounds[0]);
            }

            var min = bounds[0].Trim().Length == 0 ? null : ParseVersion(bounds[0]);
            var max = bounds[1].Trim().Length == 0 ? null : ParseVersion(bounds[1]);

            return (min == null || (range[0] == '[' ? version >= min : version > min))
                   && (max == null || (range[range.Length - 1] == ']' ? version <= max : version < max));
        }

        private static Version ParseVersion(string i_Text)
        {
            var text = i_Text.Trim();

            return Version.Parse(text.Contains('.') ? text : text + ".0").Normalize();
        }
    }
}
