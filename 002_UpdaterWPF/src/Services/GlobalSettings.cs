/*
 * Holds the updater's application-wide options as bindable properties and writes most of them
 * through to the Settings store as they change. The persisted flag setters write their key and
 * call Save only when the base Set reports a change, and they log a failed save instead of
 * throwing. The two folder paths skip that change check and let save errors propagate. The
 * constructor restores the tray, install, toast and offline-folder values. Load must run after it
 * to pull the cache path, the access-key modes, the catalog and the update ring, in that order,
 * because the catalog setter reads EditMode.
 */
using System;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows;

using Cannoli.UniversalSettings;

using HexagonUpdater.DAL.Helpers;
using HexagonUpdater.Models.Enums;

using NLog;

using Updater.WPF.Core;

using ClrExtensions = HexagonUpdater.Models.ClrExtensions;
using AccessKey = HexagonUpdater.Models.AccessKeyLocker.AccessKey;
using HexagonUpdater.Models;

namespace Updater.WPF.Services
{
    public class GlobalSettings : ViewModelBase
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Backing field kept outside the base Get/Set store; Load fills it from ClrExtensions
        /// directly, so nothing is written back or saved at that point.
        /// </summary>
        private string _downloadCacheLocation;
        private string _offlineCatalogFolder;

        public bool RunInSystemTray
        {
            get => Get<bool>();
            set
            {
                if (Set(value))
                {
                    Settings.Set(() => RunInSystemTray);

                    try { Settings.Save(); }
                    catch(Exception i_Exception) { Logger.Error(i_Exception, "Could not save settings after setting property"); }

                    // Turning the option on creates the tray icon for the running App, and turning
                    // it off removes it. The constructor's assignment also reaches here when it
                    // counts as a change, so a stored or default true shows the tray at startup.
                    if(RunInSystemTray) { SystemTrayService.ShowSystemTray(Application.Current as App); }
                    else                { SystemTrayService.DisposeSystemTray(); }
                }
            }
        }

        public bool AllowInstalls
        {
            get => Get<bool>();
            set
            {
                if(!Set(value)) { return; }

                Settings.Set(() => AllowInstalls);

                try { Settings.Save(); }
                catch(Exception i_Exception) { Logger.Error(i_Exception, "Could not save settings after setting property"); }
            }
        }

        /// <summary>
        /// Held only for binding; unlike the flags around it, this value is never written to
        /// Settings here.
        /// </summary>
        public WebConfiguration ProxyConfiguration
        {
            get => Get<WebConfiguration>();
            set => Set(value);
        }

        public bool ShowToast
        {
            get => Get<bool>();
            set
            {
                if(!Set(value)) { return; }

                Settings.Set(() => ShowToast);

                try { Settings.Save(); }
                catch(Exception i_Exception) { Logger.Error(i_Exception, "Could not save settings after setting property"); }
            }
        }

        /// <summary>
        /// Held in memory only; Load derives it from the access key each time it runs.
        /// </summary>
        public bool EditMode
        {
            get => Get<bool>();
            set => Set(value);
        }

        public bool PMMode
        {
            get => Get<bool>();
            set => Set(value);
        }

        public Catalogs SelectedCatalog
        {
            get => Get<Catalogs>();
            set
            {
                if(Set(value))
                {
                    // Stored under the literal key "Catalog", which Load reads back with
                    // BasicCatalog as its default.
                    Settings.Set("Catalog", value);

                    try { Settings.Save(); }
                    catch(Exception i_Exception) { Logger.Error(i_Exception, "Could not save settings after setting property"); }
                }

                // Rings are offered to everyone outside edit mode; in edit mode only when the
                // basic catalog is selected. Worked out on every assignment, since Load assigns
                // the unchanged default catalog.
                IsAvailableRings = !EditMode || SelectedCatalog == Catalogs.BasicCatalog;
            }
        }

        public UpdateFrequency SelectedFrequency
        {
            get => Get<UpdateFrequency>();
            set
            {
                if(Set(value))
                {
                    // The ring is saved as text under "UpdateFrequency"; Load reads that same key,
                    // using the stable ring's number as the default, and rebuilds the value with
                    // FromInt.
                    Settings.Set(nameof(UpdateFrequency), value.Ring.ToString());

                    try { Settings.Save(); }
                    catch(Exception i_Exception) { Logger.Error(i_Exception, "Could not save settings after setting property"); }
                }
            }
        }

        /// <summary>
        /// Derived flag set only by the SelectedCatalog setter and never persisted.
        /// </summary>
        public bool IsAvailableRings
        {
            get => Get<bool>();
            set => Set(value);
        }

        public string DownloadCacheLocation
        {
            get => _downloadCacheLocation;
            set
            {
                _downloadCacheLocation               = value;
                // Mirrors the path into ClrExtensions, which is the value Load reads back at
                // startup.
                ClrExtensions.DownloadCacheLocation = value;
                Settings.Set(() => DownloadCacheLocation);
                // Saved without a try/catch, unlike the flags above, so a failing save reaches the
                // caller and RaisePropertyChanged is not raised.
                Settings.Save();
                RaisePropertyChanged();
            }
        }

        /// <summary>
        /// True when the reported OS major version is 10 or higher; this is also the default for
        /// ShowToast.
        /// </summary>
        public bool IsWin10 => Environment.OSVersion.Version.Major >= 10;
        public bool IsOffline
        {
            get => Get<bool>();
            set => Set(value);
        }
        public string OfflineCatalogFolder
        {
            get => _offlineCatalogFolder;
            set
            {
                _offlineCatalogFolder = value;
                Settings.Set(() => OfflineCatalogFolder);
                Settings.Save();
                RaisePropertyChanged();
            }
        }

        public GlobalSettings() : base()
        {
            RunInSystemTray = Settings.Get(() => RunInSystemTray, true);
            AllowInstalls    = Settings.Get(() => AllowInstalls, true);
            ShowToast        = Settings.Get(() => ShowToast, IsWin10);
            // Goes through the setter, so the value, null by default, is written back and saved
            // even when it has not changed.
            OfflineCatalogFolder = Settings.Get(() => OfflineCatalogFolder, c_default: null);
        }

        public override void Load()
        {
            _downloadCacheLocation = ClrExtensions.DownloadCacheLocation;
            // The settings page has bound it already.
            RaisePropertyChanged(nameof(DownloadCacheLocation));
            // EditMode must be set before SelectedCatalog below, because the catalog setter
            // computes IsAvailableRings from it.
            EditMode           = AccessKey.CanAccess(Encryption.Encrypt("DevEditMode"));
            PMMode             = AccessKey.CanAccess(Encryption.Encrypt("PM_Mode"));

            Catalogs catalog   = Settings.Get("Catalog", Catalogs.BasicCatalog);
            // Outside edit mode the stored catalog is ignored and BasicCatalog is forced. For
            // example, without edit access the result is BasicCatalog with IsAvailableRings true.
            // With edit access and a stored non-basic catalog, that catalog is kept and
            // IsAvailableRings becomes false.
            SelectedCatalog    = !EditMode ? Catalogs.BasicCatalog : catalog;
            SelectedFrequency  = UpdateFrequency.FromInt(Settings.Get("UpdateFrequency", UpdateFrequency.StableFrequency.Ring));
        }
    }
}
