/*
 * Drives the updater's main window: it exposes commands that refresh the product lists, filter
 * them by name, and download, install, open, cancel, uninstall or save packages. Most package
 * actions go through UpdateService.UpdaterDal for the actual work and _installService for
 * scheduled installs, with telemetry calls around them. When a package has prerequisites, or
 * cannot yet be opened, the work is routed through DownloadPrerequisites, which may show a
 * selection dialog before downloading and scheduling several packages. IsBusy and IsRefreshing are
 * shared by all these paths and gate RefreshCommand, so handlers reset them in finally blocks and
 * re-raise its can-execute state. Load must run to set IsAdmin and start the first refresh.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using Cannoli.Services;
using Cannoli.Services.Services;
using Cannoli.UniversalSettings;
using Cannoli.v5_0.Commands;
using Cannoli.v5_0.Interfaces.Commands;
using HexagonUpdater.DAL.Helpers;
using HexagonUpdater.DAL.Models;
using HexagonUpdater.Models;
using HexagonUpdater.Models.Interfaces;
using NLog;
using Updater.WPF.Core;
using Updater.WPF.Properties;
using Updater.WPF.Services;
using Updater.WPF.Utilities;
using Updater.WPF.Views.AssociatedUpdatesWindow;
using Updater.WPF.Views.OtherVersionsWindow;
using Updater.WPF.Views.VersionInfoWindow;

namespace Updater.WPF.Views.MainView
{
    /// <summary>
    /// Most handlers are async void, so exceptions are caught inside each one and turned into a
    /// package error state, a log entry or a message box rather than escaping to the caller.
    /// </summary>
    public class MainViewModel : ViewModelBase
    {
        /// <summary>
        /// Queues downloaded packages for installation and runs a callback afterwards; both the
        /// direct install path and the prerequisites path use it.
        /// </summary>
        private readonly InstallService _installService;
        /// <summary>
        /// Supplies and then forgets the stored uninstall command for a package; the forget step
        /// runs only from the uninstall completion callback.
        /// </summary>
        private readonly UninstallService _uninstallService;
        /// <summary>
        /// Wraps downloads and user actions in operations, events and requests; StartOperation and
        /// EndOperation are paired by hand in several handlers.
        /// </summary>
        private readonly ITelemetryClient _telemetryClient;

        #region Properties

        public UpdateServiceViewModel UpdateService { get; set; }
        public RelayCommand RefreshCommand { get; set; }
        public RelayCommand<ProductRemote> OtherVersionsCommand { get; set; }
        public RelayCommand<object[]> VersionInfoCommand { get; set; }
        public RelayCommand<AppPackage> DownloadUpdateCommand { get; set; }
        public RelayCommand<AppPackage> CancelUpdateCommand { get; set; }
        public RelayCommand<AppPackage> InstallUpdateCommand { get; set; }
        public RelayCommand<AppPackage> OpenCommand { get; set; }
        public RelayCommand<string> UpdateSearch { get; set; }
        public RelayCommand UpdateAllCommand { get; set; }
        public RelayCommand<string> LaunchUrlCommand { get; set; }
        public RelayCommand LaunchHelpCommand { get; set; }
        public RelayCommand LaunchEStoreCommand { get; set; }
        public RelayCommand ToggleViewCommand { get; set; }
        public RelayCommand UpdateUniversalUpdaterCommand { get; set; }
        public RelayCommand<AppPackage> UninstallPackageCommand { get; set; }
        public RelayCommand<AppPackage> SaveUpdateToCommand{ get; set; }
        
        /// <summary>
        /// Holds its own command instances, separate from the properties above, keyed by name. Only
        /// the "SaveUpdateTo" entry is given a can-execute check.
        /// </summary>
        public Dictionary<string, IRelayCommand> CommandDictionary { get; set; }

        /// <summary>
        /// Setting this also re-evaluates RefreshCommand, so a busy download disables Refresh
        /// without the caller raising anything.
        /// </summary>
        public bool IsBusy
        {
            get => Get<bool>();
            set
            {
                Set(value);
                RaiseButtonBusyCheck();
            }
        }

        /// <summary>
        /// Only RefreshCommand has a can-execute rule that reads IsBusy, so it is the only command
        /// that needs raising here.
        /// </summary>
        void RaiseButtonBusyCheck()
        {
            RefreshCommand.RaiseCanExecuteChanged();
        }

        public bool IsAdmin
        {
            get => Get<bool>(); set => Set(value);
        }

        public bool IsSettingsOpen
        {
            get => Get<bool>();
            set => Set(value);
        }
        public GlobalSettings GlobalSettings
        {
            get => Get<GlobalSettings>();
            set => Set(value);
        }

        /// <summary>
        /// Unlike IsBusy, changing this does not re-raise RefreshCommand, which is why handlers
        /// call RaiseCanExecuteChanged themselves after resetting it.
        /// </summary>
        public bool IsRefreshing
        {
            get => Get<bool>(); set => Set(value);
        }
        /// <summary>
        /// Built anew from MouseX and MouseY on each read.
        /// </summary>
        public Point MouseCoordinates => new Point(MouseX, MouseY);
        public double MouseX { get => Get<double>(); set => Set(value); }
        public double MouseY { get => Get<double>(); set => Set(value); }
        public int IntroSpeed { get; set; }
        /// <summary>
        /// Read once from the product version of the executing assembly's file.
        /// </summary>
        public string Version { get; } = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductVersion;


        /// <summary>
        /// True selects the installed view; toggling flips it.
        /// </summary>
        public bool? InstalledSelected
        {
            get => Get<bool?>(nameof(InstalledSelected));
            set
            {
                // The setting is written and saved only when Set returns true. A save failure is
                // logged and does not undo the in-memory value.
                bool saveSetting = Set(value);
                if (saveSetting)
                {
                    Settings.Set<bool?>("LastTab", value);
                    try
                    {
                        Settings.Save();
                    }
                    catch (Exception e)
                    {
                        Logger.Error(e, "Could not save settings after setting LastTab");
                    }
                }
                
            }
        }

        #endregion

        /// <summary>
        /// Commands are created here, so the parameterless constructor further down leaves them all
        /// null.
        /// </summary>
        public MainViewModel(UpdateServiceViewModel i_UpdateService, InstallService i_InstallService, UninstallService i_UninstallService, GlobalSettings i_GlobalSettings, ITelemetryClient i_TelemetryClient)
        {
            _installService = i_InstallService;
            _uninstallService = i_UninstallService;
            _telemetryClient = i_TelemetryClient;

            GlobalSettings = i_GlobalSettings;
            
            UpdateService = i_UpdateService;
            RefreshCommand = new RelayCommand
                             (
                                 OnRefreshCommand,
                                 () =>
                                 {
                                     // Refresh is disabled while a package action is busy, while a
                                     // refresh is already running, or while the app collections
                                     // report busy. For example, with IsBusy false and
                                     // IsRefreshing true the result is false.
                                     return
                                        !IsBusy &&
                                        !IsRefreshing &&
                                        !UpdateService.AllAppsCollections.IsBusy(); ;
                                 }
                             );
            UpdateAllCommand     = new RelayCommand(OnUpdateAllCommand);
            UpdateSearch         = new RelayCommand<string>(OnUpdateSearch);
            UpdateUniversalUpdaterCommand = new RelayCommand(OnUpdateUniversalUpdaterCommand);
            LaunchUrlCommand     = new RelayCommand<string>(OnLaunchUrlCommand);
            LaunchEStoreCommand  = new RelayCommand(OnLaunchEStoreCommand);
            LaunchHelpCommand    = new RelayCommand(OnLaunchHelpCommand);
            InstallUpdateCommand = new RelayCommand<AppPackage>(OnInstallPackage);
            OpenCommand          = new RelayCommand<AppPackage>(OnOpenCommand);
            CancelUpdateCommand  = new RelayCommand<AppPackage>(OnCancelUpdateCommand);
            DownloadUpdateCommand = new RelayCommand<AppPackage>(OnDownloadUpdateCommand);
            
            OtherVersionsCommand = new RelayCommand<ProductRemote>(OnShowOtherVersionsCommand);

            UninstallPackageCommand = new RelayCommand<AppPackage>(OnUninstallPackageCommand);
            SaveUpdateToCommand = new RelayCommand<AppPackage>( OnSaveUpdateToCommand );
            
            // Handlers are shared with the command properties, so a command from the dictionary
            // and its matching property do the same work.
            CommandDictionary = new Dictionary<string, IRelayCommand>()
                                {
                                    {"ShowOtherVersions", new RelayCommand<ProductRemote>(OnShowOtherVersionsCommand)},
                                    {"VersionInfo", new RelayCommand<object[]>(OnShowVersionInfoCommand)},
                                    {"InstallUpdate", new RelayCommand<AppPackage>(OnInstallPackage) },
                                    {"Open", new RelayCommand<AppPackage>(OnOpenCommand) },
                                    {"CancelUpdate", new RelayCommand<AppPackage>(OnCancelUpdateCommand) },
                                    {"DownloadUpdate", new RelayCommand<AppPackage>(OnDownloadUpdateCommand) },
                                    {"UninstallPackage", new RelayCommand<AppPackage>(OnUninstallPackageCommand) },
                                    {"SaveUpdateTo", new RelayCommand<AppPackage>(OnSaveUpdateToCommand, CanSaveUpdateToCommand) },
                                    {"ToggleSubscription", new RelayCommand<AppPackage>(OnToggleSubscription) },
                                    {"ShowAssociatedDownloadsCommand", new RelayCommand<AppPackage>(OnShowAssociatedDownloadsCommand) },
                                };

            IsSettingsOpen = false;

            // On first run the "LastTab" setting is absent and the default true is used, so the
            // installed view opens. Assigning through the property also saves the setting back if
            // the value changed.
            InstalledSelected = Settings.Get("LastTab", true);

            ToggleViewCommand = new RelayCommand(OnToggleView);
            // Fixed at 7 here.
            IntroSpeed = 7;
        }

        /// <summary>
        /// Passes true to DownloadPrerequisites, so the dialog is always shown and the package
        /// itself is not added to the required list.
        /// </summary>
        private async void OnShowAssociatedDownloadsCommand(AppPackage i_Package)
        {
            try
            {
                // A package without prerequisites does nothing here apart from the state reset in
                // finally.
                if (i_Package.HasPrerequisites)
                {
                    await DownloadPrerequisites(i_Package,true);
                }                
            }
            catch (Exception e)
            {
                i_Package.UpdateStatus(ProductStates.Error);
                i_Package.ErrorStateMessage = e.Message;
                Logger.Error(e.GetBaseException(), $"Fatal error in show of package associated products ({i_Package.DownloadInfo})");
            }
            finally
            {
                // Both flags are cleared and Refresh is re-evaluated, since DownloadPrerequisites
                // sets IsBusy before showing its dialog.
                IsRefreshing = false;
                IsBusy = false;
                RefreshCommand.RaiseCanExecuteChanged();
            }
        }

        private void OnToggleSubscription(AppPackage i_Obj)
        {
            // A null value is first resolved from install state: installed becomes false, not
            // installed becomes true. After that each call flips the stored value, so true becomes
            // false and false becomes true.
            i_Obj.SubscribeToNotifications = i_Obj.SubscribeToNotifications == null ? !i_Obj.IsInstalled : !i_Obj.SubscribeToNotifications;

            // For a package that is not installed, the remote version at subscription time is
            // stored next to the flag under a key built from the normalized identity.
            if (!i_Obj.IsInstalled)
            {
                Settings.Set("NotificationSubscriptions", $"Subscription-Version-{i_Obj.Identity.NormalizeForKey()}",i_Obj.DownloadInfo.RemoteVersion);
            }
            
            // The flag is stored even when null cannot occur any more, and the settings are saved
            // on every toggle.
            Settings.Set<bool?>("NotificationSubscriptions", $"Subscription-{i_Obj.Identity.NormalizeForKey()}", i_Obj.SubscribeToNotifications);
            Settings.Save();
        }

        private void OnLaunchEStoreCommand()
        {
            Process.Start("https://shop.vendor.example/");
        }

        /// <summary>
        /// Chooses the help page from the language setting, defaulting to "en", and the lowercased
        /// culture name. For example, a culture named en-US gives lang=en-us.
        /// </summary>
        private void OnLaunchHelpCommand()
        {
            var url = string.Empty;

            try
            {
                var localization = LanguageService.GetValidLanguage(Settings.Get("Language", "en")).CultureInfo.Name.ToLower();
                url              = $"http://docs-dev.vendor.example/universal_updater/help/index.html?lang={localization}";

                // The development help site is kept only when the build configuration name
                // contains "dev" in any letter case. Any other configuration switches to the
                // production help site.
                if (!AssemblyInfoHelper.GetConfiguration().ToLower().Contains("dev"))
                {
                    url = $"http://docs.vendor.example/universal_updater/help/index.html?lang={localization}";
                }

                LaunchUrl(url);
            }
            catch (Exception e)
            {
                // Any failure, whether in language lookup or launching, logs the attempted URL,
                // which stays empty if the failure came before it was built, and opens the general
                // documentation site instead.
                Logger.Error(e, $"Could not open online help at ({url})");
                LaunchUrl("https://docs.vendor.example/");
            }
        }

        private void OnLaunchUrlCommand(string i_Obj)
        {
            // A null parameter is ignored; other values may be one of two token strings, which are
            // swapped for fixed URLs before use.
            if (i_Obj == null) return;

            if (i_Obj.Equals("::LocalizedMetrologySupport::"))
            {
                i_Obj = "https://www.vendor.example/{Culture.LongName}/contact-us/contact-customer-service";
            }

            if (i_Obj.Equals("::LocalizedProductionSupport::"))
            {
                i_Obj = "http://marketing.ps.vendor.example/supportrouting/";
            }

            // Every value, replaced or not, passes through DeTokenize before LaunchUrl checks it.
            var url = i_Obj.DeTokenize();

            LaunchUrl(url);
        }

        private void OnToggleView()
        {
            // Negating a bool? keeps null as null, so the view toggles only once the tab setting
            // holds true or false.
            InstalledSelected = !InstalledSelected;
        }

        

        /// <summary>
        /// OnDownloadUpdateCommand is async void, so this loop starts each download and moves on
        /// without waiting. EndOperation is therefore reached once all downloads have been started,
        /// not finished.
        /// </summary>
        private void OnUpdateAllCommand()
        {
            _telemetryClient.StartOperation();

            foreach (var product in UpdateService.InstalledAppsCollections)
            {
                // Products hidden by the search box are skipped, and so is the product named
                // "UniversalUpdater", which has its own command.
                if (product.IsFiltered) continue;
                if (product.Name == "UniversalUpdater") continue;

                foreach (var package in product.InstalledPackages)
                {
                    // Packages that failed before are retried along with those that have an update
                    // available. Null entries are skipped by the null-conditional checks.
                    if (package?.State == ProductStates.UpdateAvailable || package?.State == ProductStates.Failed)
                    {
                        OnDownloadUpdateCommand(package);
                    }
                }
            }

            _telemetryClient.EndOperation();
        }

        /// <summary>
        /// Shows every app whose name contains the text, ignoring case, and hides the rest. For
        /// example, "pro" keeps "Product Suite" visible. Empty text clears all filters.
        /// </summary>
        private void OnUpdateSearch(string i_Str)
        {
            foreach (var application in UpdateService.AllAppsCollections)
            {
                if (i_Str.IsNullOrEmpty() || application.Name.ToLower().Contains(i_Str.ToLower()))
                {
                    application.IsFiltered = false;
                }
                else
                {
                    application.IsFiltered = true;
                }
            }

            // The available-update summary is recalculated after filtering, so it reflects the
            // visible set.
            UpdateService.CalculateAvailableUpdate();

        }

        /// <summary>
        /// Global settings are reloaded before the refresh. Errors are only logged, and
        /// IsRefreshing is always cleared so Refresh can become enabled again.
        /// </summary>
        public async void OnRefreshCommand()
        {
            try
            {
                IsRefreshing = true;
                GlobalSettings.Load();
                await UpdateService.Refresh();
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }
            finally
            {
                IsRefreshing = false;
                RefreshCommand.RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// With no apps loaded yet, IsRefreshing is raised so Refresh stays disabled during the
        /// updater download. OnDownloadUpdateCommand clears it again in its finally block.
        /// </summary>
        private void OnUpdateUniversalUpdaterCommand()
        {
            if (!UpdateService.AllAppsCollections.Any())
            {
                IsRefreshing = true;
            }
            DownloadUpdateCommand.Execute(UpdateService.UniversalUpdaterPackage);
        }

        /// <summary>
        /// Packages with prerequisites go through the dialog flow, which schedules their own
        /// installs. Otherwise the package is scheduled directly, and after install Refresh is
        /// re-evaluated, notifications are updated and a full refresh runs.
        /// </summary>
        private async void OnInstallPackage(AppPackage i_Package)
        {
            try
            {
                if (i_Package.HasPrerequisites)
                {
                    await DownloadPrerequisites(i_Package);
                }
                else
                {
                    _installService.SchedulePackage(i_Package,
                                                    () =>
                                                    {
                                                        RefreshCommand.RaiseCanExecuteChanged();
                                                        UpdateService.RefreshNotifications();

                                                        RefreshCommand.Execute(null);
                                                    });
                }
            }
            catch (Exception e)
            {
                i_Package.UpdateStatus(ProductStates.Error);

                i_Package.ErrorStateMessage = e.Message;

                Logger.Error(e, $"Could not install package ({i_Package})");
            }
            finally
            {
                // Only IsBusy is reset here. IsRefreshing and the Refresh state are left to the
                // scheduled callback.
                IsBusy = false;
            }
        }

        private async void OnUninstallPackageCommand(AppPackage i_Package)
        {
            try
            {
                // The uninstall runs only when the user answers Yes. No and Cancel both leave the
                // package untouched.
                var result = CannoliMessageBox.Service.ShowYesNoCancel(
                    string.Format(Resources.MainViewModel_OnUninstallPackageCommand_Are_you_sure_you_want_to_uninstall, i_Package.DisplayName),
                    null,
                    Cannoli.Services.MessageBox.Types.DialogIcons.Question);

                if (result == Cannoli.Services.MessageBox.Types.DialogResults.Yes)
                {

                    _telemetryClient.TrackRequest($"Uninstall package", i_Package);
                    // The stored uninstall command is passed to the data layer. The completion
                    // callback drops that command and then refreshes, so the list reflects the
                    // removal.
                    await UpdateService.UpdaterDal.UninstallPackage(i_Package, _uninstallService.GetUninstallCommand(i_Package), false,
                        () =>
                        {
                            _uninstallService.RemoveUninstallCommand(i_Package);
                            RefreshCommand.Execute(null);
                        });
                }
            }
            catch (Exception e)
            {
                // Failures are both logged and shown to the user, and the package state is not
                // changed.
                Logger.Error(e, $"Could not uninstall package ({i_Package})");
                CannoliMessageBox.Service.ShowError(e.Message);
            }
        }

        /// <summary>
        /// For a null DownloadInfo the null-conditional gives null, so the command is disabled. It
        /// is enabled only when a remote location exists.
        /// </summary>
        private bool CanSaveUpdateToCommand(AppPackage i_Package) => i_Package.DownloadInfo?.RemoteLocation != null;

        private async void OnSaveUpdateToCommand(AppPackage i_Package)
        {
            // The state is captured before any work, so a cancelled download can put it back
            // exactly.
            var previousState = i_Package.State;
            var isOperationStarted = false;

            try
            {
                var sfd = new System.Windows.Forms.SaveFileDialog()
                          {
                              FileName = i_Package.DownloadInfo.LocalFilename
                          };

                var dr = sfd.ShowDialog();

                // Cancelling the file dialog returns before telemetry starts, which is why
                // isOperationStarted guards EndOperation in finally.
                if (dr == System.Windows.Forms.DialogResult.Cancel)
                {
                    return;
                }

                _telemetryClient.StartOperation(false);
                isOperationStarted = true;
                _telemetryClient.TrackEvent($"Download installer to location", i_Package);

                await _telemetryClient.DependencyOperationAsync(async () =>
                                                                {
                                                                    // Unlike the plain download, this passes the chosen
                                                                    // file path and the saved state to the data layer,
                                                                    // and no install follows.
                                                                    await UpdateService.UpdaterDal.DownloadUpdate(i_Package,
                                                                                                                  (i_Busy) =>
                                                                                                                  {
                                                                                                                      IsBusy = i_Busy;
                                                                                                                  },
                                                                                                                  sfd.FileName,
                                                                                                                  previousState);
                                                                },
                                                                $"Download installer to location",
                                                                $"Downloading package ({i_Package.DownloadInfo.RemoteLocation})",
                                                                i_Package);
            }
            catch (WebClientDownloadException e)
            {
                // A download exception marks the package as errored with the "no longer available"
                // message, while other exceptions keep their own message.
                i_Package.UpdateStatus(ProductStates.Error);

                i_Package.ErrorStateMessage = Resources.MainViewModel_OnDownloadUpdateCommand_Update_no_longer_available;

                e.AppendDownloadInfo(i_Package.DownloadInfo);

                Logger.Error(e.GetBaseException(), $"Failed to download package ({i_Package.DownloadInfo?.RemoteLocation})");
            }
            catch (TaskCanceledException)
            {
                // Cancellation restores the captured state instead of marking an error.
                i_Package.UpdateStatus(previousState);
                Logger.Trace($"Download installer canceled {i_Package.DownloadInfo}");

                _telemetryClient.TrackEvent($"Download installer canceled", i_Package);
            }
            catch (Exception e)
            {
                i_Package.UpdateStatus(ProductStates.Error);

                i_Package.ErrorStateMessage = e.Message;

                e.AppendDownloadInfo(i_Package.DownloadInfo);

                Logger.Error(e.GetBaseException(), $"Fatal error in download of package ({i_Package.DownloadInfo?.RemoteLocation})");
            }
            finally
            {
                IsBusy = false;
                if (isOperationStarted)
                {
                    _telemetryClient.EndOperation();
                }
            }

        }

        /// <summary>
        /// A package whose requirements are not satisfied is routed into the prerequisites flow
        /// instead of being launched. Otherwise the data layer opens it.
        /// </summary>
        private async void OnOpenCommand(AppPackage i_Package)
        {
            try
            {
                if (i_Package.IsNotSatisfied)
                {
                     await DownloadPrerequisites(i_Package);
                }
                else
                {
                    _telemetryClient.TrackRequest($"Launch package", i_Package);
                    await UpdateService.UpdaterDal.OpenPackage(i_Package);
                }
                
            }
            catch (Exception e)
            {
                i_Package.UpdateStatus(ProductStates.Error);

                i_Package.ErrorStateMessage = e.Message;

                Logger.Error(e.GetBaseException(), $"Fatal error in launch of package ({i_Package.DownloadInfo})");
            }
            finally
            {
                IsRefreshing = false;
                IsBusy = false;

                RefreshCommand.RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// The download handlers catch TaskCanceledException and restore their saved state. Refresh
        /// is re-evaluated whether or not the cancel call throws.
        /// </summary>
        private async void OnCancelUpdateCommand(AppPackage i_Package)
        {
            try
            {
                _telemetryClient.TrackRequest($"Cancel Download", i_Package);
                await UpdateService.UpdaterDal.DownloadCancelUpdate(i_Package);
            }
            finally
            {
                RefreshCommand.RaiseCanExecuteChanged();
            }
        }

        private async void OnDownloadUpdateCommand(AppPackage i_Package)
        {
            // Captured before the download so that a cancellation can restore it.
            var previousState = i_Package.State;
            try
            {
                // With prerequisites, DownloadPrerequisites downloads and schedules everything
                // itself, so the install step below is skipped.
                if (i_Package.HasPrerequisites)
                {
                    await DownloadPrerequisites(i_Package);
                }
                else
                {
                    
                    _telemetryClient.StartOperation(false);
                    _telemetryClient.TrackEvent($"Download package", i_Package);

                    await _telemetryClient.DependencyOperationAsync(async () =>
                                                                    {
                                                                        await UpdateService.UpdaterDal.DownloadUpdate(i_Package, (i_Busy) =>
                                                                                                                                 {
                                                                                                                                     IsBusy = i_Busy;
                                                                                                                                 });
                                                                    },
                                                                    $"Download package",
                                                                    $"Downloading package ({i_Package.DownloadInfo.RemoteLocation})",
                                                                    i_Package);

                    // Runs only after the awaited download completes without throwing. Any
                    // exception jumps past it to a catch block.
                    InstallUpdateCommand.Execute(i_Package);
                    
                }
            }
            catch (WebClientDownloadException e)
            {
                i_Package.UpdateStatus(ProductStates.Error);

                i_Package.ErrorStateMessage = Resources.MainViewModel_OnDownloadUpdateCommand_Update_no_longer_available;

                e.AppendDownloadInfo(i_Package.DownloadInfo);

                Logger.Error(e.GetBaseException(), $"Failed to download package ({i_Package.DownloadInfo?.RemoteLocation})");

                // Making the two references equal stops the refresh at the end of this method
                // after a failed download.
                i_Package.BaselineDownloadInfo = i_Package.DownloadInfo;
            }
            catch (TaskCanceledException)
            {
                Logger.Trace($"Download canceled {i_Package.DownloadInfo}");
                i_Package.UpdateStatus(previousState);
            }
            catch (Exception e)
            {
                i_Package.UpdateStatus(ProductStates.Error);

                i_Package.ErrorStateMessage = e.Message;

                e.AppendDownloadInfo(i_Package.DownloadInfo);

                Logger.Error(e.GetBaseException(), $"Fatal error in download of package ({i_Package.DownloadInfo?.RemoteLocation})");
            }
            finally
            {

                IsRefreshing = false;
                IsBusy = false;

                RefreshCommand.RaiseCanExecuteChanged();

            }

            // Runs after finally. In every path except the WebClientDownloadException one, the
            // baseline is left as it was, and a differing DownloadInfo triggers a full refresh.
            if (i_Package.BaselineDownloadInfo != i_Package.DownloadInfo)
            {
                RefreshCommand.Execute(null);
            }
        }


        /// <summary>
        /// i_ForceShowDialog true always shows the dialog and leaves i_Package out of the required
        /// list. With false, a satisfied package skips the dialog and is downloaded and installed
        /// as its own sole required entry.
        /// </summary>
        private async System.Threading.Tasks.Task DownloadPrerequisites(AppPackage i_Package, bool i_ForceShowDialog = false)
        {
            var dlg = new AssociatedUpdatesWindow.AssociatedUpdatesWindow()
                      {
                          Owner = WindowService.GetMainWindow()
                      };

            var vm = dlg.DataContext as AssociatedUpdatesWindowViewModel;
            // If the window's data context is not the expected view model, nothing is downloaded
            // or scheduled.
            if (vm == null)
            {
                return;
            }

            vm.Package = i_Package;

            var taskList = new List<System.Threading.Tasks.Task>();
            var installList = new List<AppPackage>();
            
            if (!i_ForceShowDialog && vm.IsSatisfied)
            {
                vm.RequiredPackages.Add(new AppPackageSelectable()
                    {
                        AppPackage = i_Package,
                        IsSelected = true
                    });
            }
            else
            {
                // Set before the modal dialog. The callers' finally blocks clear it again.
                IsBusy = true;

                var result = dlg.ShowDialog();

                // Closing the dialog with anything other than true, including null, abandons the
                // whole flow before any download is queued.
                if (result != true)
                {
                    return;
                }

                if (!i_ForceShowDialog)
                {
                    vm.RequiredPackages.Add(new AppPackageSelectable()
                                            {
                                                AppPackage = i_Package,
                                                IsSelected = true
                                            });
                }

                // Selected optional packages are queued first, then selected required ones. Both
                // lists feed the same taskList and installList.
                foreach (var package in vm.OptionalPackages.Where(i_X => i_X.IsSelected).Select(i_X => i_X.AppPackage))
                {
                    // Each package's product is looked up in all collections and marked active so
                    // its package list refreshes, before the download is queued.
                    var product = ProductRemote.FindProductRemote(UpdateService.AllAppsCollections, package);
                    package.IsActive = true;
                    product.RaisePackageCollectionsPropertyChangedEvent();

                    product.AreOtherVersionsActive = true;
                    
                    taskList.Add(_telemetryClient.DependencyOperationAsync(async () =>
                                                                  {
                                                                      await UpdateService.UpdaterDal.DownloadUpdate(package,
                                                                                                                    (i_Busy) =>
                                                                                                                    {
                                                                                                                        IsBusy = i_Busy;
                                                                                                                    });
                                                                  },
                                                                  $"Download package",
                                                                  $"Downloading package ({package.DownloadInfo.RemoteLocation})",
                                                                  package));

                    installList.Add(package);
                }



            }

            foreach (var package in vm.RequiredPackages.Where(i_X => i_X.IsSelected).Select(i_X => i_X.AppPackage))
            {
                var product = ProductRemote.FindProductRemote(UpdateService.AllAppsCollections, package);
                package.IsActive = true;
                product.RaisePackageCollectionsPropertyChangedEvent();

                product.AreOtherVersionsActive = true;

                taskList.Add(_telemetryClient.DependencyOperationAsync(async () =>
                                                              {
                                                                  await UpdateService.UpdaterDal.DownloadUpdate(package,
                                                                                                                (i_Busy) =>
                                                                                                                {
                                                                                                                    IsBusy = i_Busy;
                                                                                                                });
                                                              },
                                                              $"Download package",
                                                              $"Downloading package ({package.DownloadInfo.RemoteLocation})",
                                                              package));
                
                installList.Add(package);
            }

            
            // This operation is started for the parent package; the handlers that call this method
            // do not end it themselves.
            _telemetryClient.StartOperation(false);
            _telemetryClient.TrackEvent($"Download package", i_Package);

            // Tasks are awaited one at a time in list order. A cancellation in one task does not
            // stop the loop from awaiting the rest.
            foreach (var task in taskList)
            {
                try
                {
                    await task;
                }
                catch (TaskCanceledException)
                {

                    // The cancelled task does not say which package it belonged to, so the first
                    // package whose DownloadInfo is flagged cancelled is taken. Its flag is
                    // cleared afterwards so a later cancellation finds a different package.
                    var abandoned = vm.RequiredPackages.Concat(vm.OptionalPackages).FirstOrDefault(i_X => i_X.AppPackage.DownloadInfo.IsCanceled);

                    if (abandoned == null)
                    {
                        Logger.Error("CancelDownload: Could not find package after cancel!");
                        continue;
                    }


                    Logger.Trace($"CancelDownload: Download canceled {abandoned.AppPackage.DownloadInfo}");
                    abandoned.AppPackage.RevertStatus();

                    Logger.Trace($"CancelDownload: Status reverted ({abandoned.AppPackage.DownloadInfo}) = {abandoned.AppPackage.State}");

                    // A cancelled package is dropped from installList, so only downloads that were
                    // not cancelled are scheduled below.
                    installList.Remove(abandoned.AppPackage);

                    abandoned.AppPackage.DownloadInfo.IsCanceled = false;
                }
            }
            
            // Each remaining package gets its own callback, so a refresh runs after every
            // individual install.
            foreach (var package in installList)
            {
                Logger.Trace($"Scheduling ({package.DownloadInfo}) for install");

                _installService.SchedulePackage(package,
                    () =>
                    {
                        Logger.Trace("Refresh after install of prerequisites");

                        RefreshCommand.RaiseCanExecuteChanged();
                        UpdateService.RefreshNotifications();
                        RefreshCommand.Execute(null);
                    });
            }
        }

        /// <summary>
        /// Lets the user pick another version of a product. Choosing one older than the installed
        /// version asks for confirmation first, and No aborts.
        /// </summary>
        private void OnShowOtherVersionsCommand(ProductRemote i_Product)
        {

            var window = new OtherVersionsWindow.OtherVersionsWindow()
                    {
                        Owner = WindowService.GetMainWindow()
                    };
            var vm = window.DataContext as OtherVersionsWindowViewModel;
            vm.Product = i_Product;
            
            if (window.ShowDialog() == true)
            {
                // Example: selecting a package whose download version is 2.0 while 3.0 is
                // installed triggers the prompt. An equal or newer version goes straight to
                // download.
                if (vm.Selected.DownloadInfo.Version < vm.Selected.InstalledVersion)
                {
                    var mbr = new Cannoli.Services.MessageBox.MessageBoxService()
                        .ShowYesNo(Resources.MainViewModel_OnShowOtherVersionsCommand_SelectedVersionIsOlderThanInstalled,
                                   Resources.MainViewModel_OnShowOtherVersionsCommand_Uninstall_newer_version,
                                   Cannoli.Services.MessageBox.Types.DialogIcons.Question);

                    if (mbr == Cannoli.Services.MessageBox.Types.DialogResults.No)
                    {
                        return;
                    }

                }

                // The chosen package is marked active and the product's package lists are notified
                // before the download starts.
                vm.Selected.IsActive = true;
                i_Product.RaisePackageCollectionsPropertyChangedEvent();

                DownloadUpdateCommand.Execute(vm.Selected);
                
                i_Product.AreOtherVersionsActive = true;
            }
        }


        /// <summary>
        /// Expects a two-element array: element 0 the product and element 1 the package. The as
        /// casts yield null for elements of the wrong type.
        /// </summary>
        private void OnShowVersionInfoCommand(object[] i_Objects)
        {
            var window = new VersionInfoWindow.VersionInfoWindow()
                    {
                        Owner = WindowService.GetMainWindow()
                    };
            var vm = window.DataContext as VersionInfoWindowViewModel;
            vm.Product  = i_Objects[0] as ProductRemote;
            vm.Selected = i_Objects[1] as AppPackage;
            window.ShowDialog();
        }

        /// <summary>
        /// Strings that fail IsUrl are ignored silently. Launched URLs are tracked as a zero-length
        /// request stamped with the current UTC time.
        /// </summary>
        private void LaunchUrl(string i_Url)
        {
            if (!i_Url.IsUrl())
            {
                return;
            }

            _telemetryClient.TrackRequest($"Launching Url ({i_Url})", DateTimeOffset.UtcNow, TimeSpan.Zero);
            Process.Start(i_Url);
        }


        /// <summary>
        /// Checks whether the current Windows identity is in the built-in Administrators role.
        /// </summary>
        private bool IsRunAsAdmin()
        {
            return new System.Security.Principal.WindowsPrincipal(
                                                                  System.Security.Principal.WindowsIdentity.GetCurrent())
                .IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator);
        }

        /// <summary>
        /// OnRefreshCommand is async void, so base.Load runs while the first refresh may still be
        /// in progress.
        /// </summary>
        public override void Load()
        {
            IsAdmin = IsRunAsAdmin();

            OnRefreshCommand();
            
            base.Load();
        }

        /// <summary>
        /// Leaves every service field and command null; only the other constructor wires them.
        /// </summary>
        public MainViewModel()
        {
        }

        #region Loggers

        /// <summary>
        /// One logger is shared by all instances and named after this class.
        /// </summary>
        static readonly Logger Logger = LogManager.GetCurrentClassLogger();

        #endregion
    }
}
