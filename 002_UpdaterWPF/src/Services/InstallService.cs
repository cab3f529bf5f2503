/*
 * Runs package installs one at a time on a single background loop fed by a thread-safe queue.
 * SchedulePackage marks a package as scheduled and starts the loop on first use. The loop takes
 * each package and resolves an uninstall command when the installed version is newer than the
 * download. It then installs through the updater DAL on the UI dispatcher, wrapped in telemetry.
 * After a successful install the package's uninstall command is saved to Settings for later
 * lookups by UninstallService. Once the queue drains, the completion action runs on the UI thread
 * and the loop polls for more work.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

using Cannoli.Services.MessageBox;
using Cannoli.UniversalSettings;

using HexagonUpdater.DAL;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.Models;
using HexagonUpdater.Models.Interfaces;

using NLog;

using Updater.WPF.Utilities;
using Updater.WPF.Views.TerminateHostAppWindow;

namespace Updater.WPF.Services
{
    public class InstallService
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        
        private readonly UpdateServiceViewModel _updateService;
        private readonly UninstallService _uninstallService;
        private readonly ITelemetryClient _telemetryClient;
        /// <summary>
        /// A bag gives no ordering guarantee, so packages may install in a different order than
        /// they were scheduled.
        /// </summary>
        private readonly ConcurrentBag<AppPackage> _installQueue = new ConcurrentBag<AppPackage>();
        /// <summary>
        /// Null until the first SchedulePackage call; after that it holds the one long-running
        /// loop.
        /// </summary>
        private Task _processor;
        private readonly CancellationTokenSource _cancellationTokenSource = new CancellationTokenSource();
        
        public InstallService(UpdateServiceViewModel i_UpdateService, UninstallService i_UninstallService,
                              ITelemetryClient i_TelemetryClient)
        {
            _updateService    = i_UpdateService;
            _uninstallService = i_UninstallService;
            _telemetryClient  = i_TelemetryClient;
        }

        /// <summary>
        /// Requests cancellation, which the loop checks only after a pass finishes and new work has
        /// arrived.
        /// </summary>
        ~InstallService() { _cancellationTokenSource.Cancel(); }

        public void SchedulePackage(AppPackage i_Package, Action i_CompletionAction)
        {
            i_Package.UpdateStatus(ProductStates.Scheduled_For_Install);
            _installQueue.Add(i_Package);
            // Only the first call starts the loop, so the completion action from that first call
            // is the one run after every drain; actions passed later are not used.
            if(_processor == null) { _processor = Task.Run(() => ProcessQueue(i_CompletionAction)); }
        }

        private async Task ProcessQueue(Action i_CompletionAction)
        {
            do
            {
                while(_installQueue.Any())
                {
                    if(_installQueue.TryTake(out AppPackage workPackage))
                    {
                        try
                        {
                            var uninstallCommand = "";
                            // Only for a downgrade, such as installed 2.1 against download 2.0, is
                            // the installed version's command looked up; otherwise it stays empty.
                            // The lookup returns null if resolving it throws.
                            if(workPackage.InstalledVersion > workPackage.DownloadInfo.Version) { uninstallCommand = _uninstallService.GetUninstallCommand(workPackage); }

                            // The delegate is handed to InstallUpdate rather than run here. When
                            // it runs, a successful uninstall also deletes the stored command for
                            // the installed version.
                            await InstallPackage(workPackage, async () => 
                            {
                                await _updateService.UpdaterDal.UninstallPackage(workPackage, uninstallCommand, onSuccess: () => { _uninstallService.RemoveUninstallCommand(workPackage); });
                            });

                            // Store the uninstall command for future versions.
                            if(workPackage.DownloadInfo.LocalUninstallCommand.IsNotNullOrEmpty())
                            {
                                // Saved in the "UninstallCommands" section keyed by the package,
                                // so GetUninstallCommand can fall back to it when the catalog has
                                // no matching entry.
                                Settings.Set("UninstallCommands", workPackage.ToSettingsKey(), workPackage.DownloadInfo.LocalUninstallCommand);
                                Settings.Save();
                            }
                        }
                        catch(Exception i_Exception) { Logger.Error(i_Exception); }
                    }
                }

                // Invoke blocks this loop until the completion action has run on the UI thread.
                Application.Current.Dispatcher.Invoke(() => i_CompletionAction?.Invoke());

                // Polls once a second; the cancellation check below is reached only after a new
                // package arrives.
                while(!_installQueue.Any()) { await Task.Delay(1000); }
            }
            while(!(_cancellationTokenSource.IsCancellationRequested));
        }

        private async Task InstallPackage(AppPackage i_Package, Func<Task> i_UninstallCommand)
        {
            try
            {
                // Invoke with an async delegate returns that delegate's Task, so the window is
                // built on the UI thread and this await lasts until the whole install finishes.
                await Application.Current.Dispatcher.Invoke(async () =>
                {
                    var window = WindowService.GetMainWindow();
                    // Owned by the main window and passed into the install call.
                    var terminationWindow = new TerminateHostAppWindow { Owner = window };

                    _telemetryClient.TrackEvent("Install package", i_Package);
                    await _telemetryClient.DependencyOperationAsync(
                        async () =>
                        {
                            await _updateService.UpdaterDal.InstallUpdate(i_Package, i_UninstallCommand, terminationWindow);
                        },
                        name: "Install package",
                        commandName: $"Installing ({i_Package.DownloadInfo.LocalFilename})",
                        data: i_Package);
                });
            }
            catch(Exception i_Exception)
            {
                // Failures are shown and logged here, then rethrown, so the caller skips the
                // uninstall-command save.
                i_Package.UpdateStatus(ProductStates.Install_Failed);
                i_Package.ErrorStateMessage = Properties.Resources.InstallService_InstallPackage_Refresh_and_try_again;
                new MessageBoxService().ShowError(i_Exception.Message);
                Logger.Error(i_Exception);
                throw;
            }
        }
    }
}
