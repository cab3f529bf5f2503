using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Cannoli.UniversalSettings;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using DownloadInfo = Models.DownloadInfo;

namespace HexagonUpdater.Models
{
    /// <summary>
    /// One package of a product: its builds open to the key ring, the version installed on this
    /// machine (the file version of its identifying file) and its state.
    /// </summary>
    public class AppPackage : ObservableModel
    {
        private ProductStates _state;
        private ProductStates _previousState;
        private string _errorStateMessage;
        private DownloadInfo _downloadInfo;
        private bool _isActive;
        private bool _isFiltered;
        private bool? _subscribeToNotifications;
        private bool _isSubscriptionRead;
        private List<DownloadInfo> _downloads = new List<DownloadInfo>();

        public AppPackage()
        {
        }

        /// <summary>
        /// i_Downloads are the open builds; i_LockedNewest the newest build only a missing key
        /// would open.
        /// </summary>
        internal AppPackage(string i_Identity, NodeMetaData i_MetaData, IEnumerable<DownloadInfo> i_Downloads, Version i_LockedNewest)
        {
            Identity = i_Identity;
            DisplayName = i_MetaData.DisplayName;
            InstallPath = i_MetaData.InstallPath.DeTokenize().WindowsToLocalPath();
            IdentifyingFile = i_MetaData.IdentifyingFile.WindowsToLocalPath();
            Icon = i_MetaData.Icon;
            ReleaseNotes = i_MetaData.ReleaseNotes;
            LockedNewest = i_LockedNewest;
            InstalledVersion = ReadInstalledVersion();
            SetDownloads(i_Downloads);
        }

        #region Properties

        public string Identity { get; set; }

        public string DisplayName { get; set; }

        public string InstallPath { get; set; }

        public string IdentifyingFile { get; set; }

        public string Icon { get; set; }

        public string ReleaseNotes { get; set; }

        /// <summary>
        /// Null when the identifying file is not on this machine.
        /// </summary>
        public Version InstalledVersion { get; private set; }

        public bool IsInstalled => InstalledVersion != null;

        public ProductStates State
        {
            get => _state;
            private set
            {
                _state = value;
                RaisePropertyChanged();
            }
        }

        public string ErrorStateMessage
        {
            get => _errorStateMessage;
            set
            {
                _errorStateMessage = value;
                RaisePropertyChanged();
            }
        }

        /// <summary>
        /// The build on offer: the newest open build unless another one was chosen.
        /// </summary>
        public DownloadInfo DownloadInfo
        {
            get => _downloadInfo;
            set
            {
                _downloadInfo = value;
                RaisePropertyChanged();
                RaisePropertyChanged(nameof(OtherDownloads));
            }
        }

        /// <summary>
        /// The newest open baseline (full installer) build.
        /// </summary>
        public DownloadInfo BaselineDownloadInfo { get; set; }

        /// <summary>
        /// Open builds other than the one on offer, newest first.
        /// </summary>
        public IEnumerable<DownloadInfo> OtherDownloads => _downloads.Where(i_X => i_X != DownloadInfo);

        /// <summary>
        /// Installed, a newer build is offered, and notifications were not turned off for it.
        /// </summary>
        public bool IsUpdatePending => IsInstalled && DownloadInfo?.Version > InstalledVersion && SubscribeToNotifications != false;

        public PreReqSet PrerequisitesRequired => ReadPrerequisites("PrerequisiteRequired");

        public PreReqSet PrerequisitesOptional => ReadPrerequisites("PrerequisiteOptional");

        public bool HasPrerequisites => PrerequisitesRequired?.Files?.Any() == true || PrerequisitesOptional?.Files?.Any() == true;

        /// <summary>
        /// Installed, but a required prerequisite is not installed in a fitting version.
        /// </summary>
        public bool IsNotSatisfied
        {
            get
            {
                if (!IsInstalled || Catalog == null)
                {
                    return false;
                }

                var products = Catalog.Apps.ToList();

                return (PrerequisitesRequired?.Files ?? new List<PreReqFile>()).Any(i_File =>
                    !new PackageVersionRangeService(i_File.LatestInstalled(products), i_File.ToValidAppPackages(products), i_File).IsSatisfied);
            }
        }

        public bool IsActive
        {
            get => _isActive;
            set
            {
                _isActive = value;
                RaisePropertyChanged();
            }
        }

        public bool IsFiltered
        {
            get => _isFiltered;
            set
            {
                _isFiltered = value;
                RaisePropertyChanged();
            }
        }

        /// <summary>
        /// The user's choice, read from the settings section "NotificationSubscriptions"; null when
        /// none was made.
        /// </summary>
        public bool? SubscribeToNotifications
        {
            get
            {
                if (!_isSubscriptionRead && Identity != null)
                {
                    _subscribeToNotifications = Settings.Get<bool?>("NotificationSubscriptions", $"Subscription-{Identity.NormalizeForKey()}", null);
                    _isSubscriptionRead = true;
                }

                return _subscribeToNotifications;
            }
            set
            {
                _subscribeToNotifications = value;
                _isSubscriptionRead = true;
                RaisePropertyChanged();
            }
        }

        [JsonIgnore]
        internal AppPackageCatalog Catalog { get; set; }

        internal Version LockedNewest { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// Sets the state and remembers the one before, for RevertStatus.
        /// </summary>
        public void UpdateStatus(ProductStates i_State)
        {
            _previousState = State;
            State = i_State;
        }

        public void RevertStatus()
        {
            State = _previousState;
        }

        /// <summary>
        /// Settings key of the package at a version; without one, at the version on offer.
        /// </summary>
        public string ToSettingsKey(Version i_Version = null) => $"{Identity.NormalizeForKey()}-{i_Version ?? DownloadInfo?.Version}";

        public override string ToString() => $"{Identity} {InstalledVersion} -> {DownloadInfo}";

        internal void SetDownloads(IEnumerable<DownloadInfo> i_Downloads)
        {
            _downloads = i_Downloads.OrderByDescending(i_X => i_X.Version).ToList();
            DownloadInfo = _downloads.FirstOrDefault();
            BaselineDownloadInfo = _downloads.FirstOrDefault(i_X => i_X.IsaBaseLine);
            _state = _previousState = EvaluateState();
        }

        /// <summary>
        /// Re-reads the installed version, after an install or an uninstall.
        /// </summary>
        internal void RefreshInstalledState()
        {
            InstalledVersion = ReadInstalledVersion();
            UpdateStatus(EvaluateState());
        }

        private ProductStates EvaluateState()
        {
            if (!IsInstalled)
            {
                return ProductStates.NotInstalled;
            }

            if (DownloadInfo?.Version > InstalledVersion)
            {
                return ProductStates.UpdateAvailable;
            }

            return LockedNewest > InstalledVersion ? ProductStates.PasswordRequired : ProductStates.UpToDate;
        }

        private Version ReadInstalledVersion()
        {
            if (InstallPath.IsNullOrEmpty() || IdentifyingFile.IsNullOrEmpty())
            {
                return null;
            }

            var path = Path.Combine(InstallPath, IdentifyingFile);
            if (!File.Exists(path))
            {
                return null;
            }

            // A file without version information counts as installed at 0.0.0.0.
            var info = FileVersionInfo.GetVersionInfo(path);
            return new Version(info.FileMajorPart, info.FileMinorPart, info.FileBuildPart, info.FilePrivatePart);
        }

        private PreReqSet ReadPrerequisites(string i_Key)
        {
            object value = null;
            if (DownloadInfo?.ObjectProperties?.TryGetValue(i_Key, out value) != true || value == null)
            {
                return null;
            }

            return value as PreReqSet ?? JToken.FromObject(value).ToObject<PreReqSet>();
        }

        #endregion
    }
}
