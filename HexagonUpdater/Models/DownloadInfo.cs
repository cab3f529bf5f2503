using System;
using System.Collections.Generic;
using LiteDB;

namespace Models
{
    /// <summary>
    /// One downloadable build of a package, as the catalog lists it under a node's metadata.
    /// </summary>
    public class DownloadInfo
    {
        public Version Version { get; set; }

        /// <summary>
        /// The version as the server publishes it, shown in toasts and kept with subscriptions.
        /// </summary>
        public string RemoteVersion { get; set; }

        public string DisplayName { get; set; }

        /// <summary>
        /// Name of the installer in the download cache.
        /// </summary>
        public string LocalFilename { get; set; }

        /// <summary>
        /// Command line that installs the downloaded file; "{File}" stands for its path. Empty runs
        /// the file itself.
        /// </summary>
        public string LocalInstallCommand { get; set; }

        public string LocalUninstallCommand { get; set; }

        /// <summary>
        /// Absolute URL, or a path relative to the catalog's server or folder.
        /// </summary>
        public string RemoteLocation { get; set; }

        /// <summary>
        /// Id of the catalog node that lists this build.
        /// </summary>
        public Guid ParentGuid { get; set; }

        public long RemoteSize { get; set; }

        public DateTime RemoteDateTime { get; set; }

        public DateTime? MajorReleaseDateTime { get; set; }

        public bool IsaBaseLine { get; set; }

        /// <summary>
        /// Free-form properties; "PrerequisiteRequired" and "PrerequisiteOptional" hold an object
        /// with a Files list of PreReqFile.
        /// </summary>
        public Dictionary<string, object> ObjectProperties { get; set; } = new Dictionary<string, object>();

        /// <summary>
        /// Set by the download when it is cancelled; the caller clears it.
        /// </summary>
        [BsonIgnore]
        public bool IsCanceled { get; set; }

        public override string ToString() => $"{DisplayName} {RemoteVersion ?? Version?.ToString()} ({LocalFilename})";
    }
}
