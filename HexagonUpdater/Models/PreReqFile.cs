using System;
using System.Collections.Generic;
using System.Linq;

namespace HexagonUpdater.Models
{
    /// <summary>
    /// The value of a build's "PrerequisiteRequired" or "PrerequisiteOptional" property.
    /// </summary>
    public class PreReqSet
    {
        public List<PreReqFile> Files { get; set; } = new List<PreReqFile>();
    }

    /// <summary>
    /// A prerequisite: packages whose identity starts with Name, in the version range Version
    /// ("1.2" means 1.2 or later; "[1.2]", "[1.0,2.0)", "(,3.0]" as intervals). Conditions are
    /// further ranges the installed version must meet to be listed as satisfying.
    /// </summary>
    public class PreReqFile
    {
        public string Name { get; set; }
        public string Version { get; set; }
        public List<string> Conditions { get; set; } = new List<string>();

        /// <summary>
        /// Packages of the catalog that can fill this prerequisite.
        /// </summary>
        public IEnumerable<AppPackage> ToValidAppPackages(IEnumerable<ProductRemote> i_Products)
        {
            return i_Products.SelectMany(i_X => i_X.Packages)
                             .Where(i_X => i_X.DownloadInfo != null && i_X.Identity.StartsWith(Name, StringComparison.InvariantCultureIgnoreCase))
                             .ToList();
        }

        /// <summary>
        /// The highest installed package that can fill this prerequisite.
        /// </summary>
        internal AppPackage LatestInstalled(IEnumerable<ProductRemote> i_Products)
        {
            return i_Products.Where(i_X => Name.StartsWith(i_X.Name, StringComparison.InvariantCultureIgnoreCase))
                             .SelectMany(i_X => i_X.InstalledPackages)
                             .Where(i_X => i_X.IsInstalled && i_X.Identity.StartsWith(Name, StringComparison.InvariantCultureIgnoreCase))
                             .OrderByDescending(i_X => i_X.InstalledVersion)
                             .FirstOrDefault();
        }
    }
}
