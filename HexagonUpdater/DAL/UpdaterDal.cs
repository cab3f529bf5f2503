using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Cannoli.UniversalSettings;
using HexagonUpdater.DAL.Helpers;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.DAL.LightDb;
using HexagonUpdater.DAL.Services;
using HexagonUpdater.Models;
using HexagonUpdater.Models.AccessKeyLocker;
using HexagonUpdater.Models.Enums;
using HexagonUpdater.Models.Interfaces;
using NLog;
using DownloadInfo = Models.DownloadInfo;

namespace HexagonUpdater.DAL
{
    /// <summary>
    /// The catalog (from the server or the offline folder), downloads into the download cache,
    /// and the installer and uninstall commands of packages.
    /// </summary>
    public class UpdaterDal : IUpdaterDal
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        private readonly LightDbCatalogManager _catalogManager;
        private readonly ConcurrentDictionary<DownloadInfo, CancellationTokenSource> _downloads = new ConcurrentDictionary<DownloadInfo, CancellationTokenSource>();

        public UpdaterDal(LightDbCatalogManager i_CatalogManager, WebConfiguration i_ProxyConfiguration)
        {
            _catalogManager = i_CatalogManager;
            HttpService = new HttpService(i_ProxyConfiguration);
        }

        public ICatalogManager CatalogManager => _catalogManager;

        public IHttpService HttpService { get; }

        #region Catalog

        /// <summary>
        /// The catalog chosen in the settings; as in GlobalSettings, only edit mode may choose another
        /// than the basic catalog.
        /// </summary>
        public Catalogs GetSelectedCatalog() =>
            AccessKey.CanAccess(Encryption.Encrypt("DevEditMode")) ? Settings.Get("Catalog", Catalogs.BasicCatalog) : Catalogs.BasicCatalog;

        public string GetCatalogFilename() => $"{GetSelectedCatalog()}.json";

        /// <summary>
        /// The catalog file: the appSetting "CatalogFile", prefixed by the catalog's name for any
        /// catalog but the basic one.
        /// </summary>
        private string GetCatalogFile()
        {
            var file = ConfigurationManager.AppSettings["CatalogFile"];
            var catalog = GetSelectedCatalog();

            return catalog == Catalogs.BasicCatalog ? file : $"{catalog}_{file}";
        }

        public async Task<AppPackageCatalog> InitializeAppPackageCatalog<TDb>(AccessKey i_Key, string i_CatalogUrl, bool i_IsOffline) where TDb : IUpdaterDatabase, new()
        {
            var settings = new DefaultCatalogSettings { Server = i_CatalogUrl, File = GetCatalogFile() };

            // An offline folder names its catalog file in the settings file written beside it.
            var settingsFile = Path.Combine(i_CatalogUrl ?? string.Empty, GetCatalogFilename());
            if (i_IsOffline && File.Exists(settingsFile))
            {
                settings.File = JsonService.Deserialize<DefaultCatalogSettings>(settingsFile).File;
            }

            Logger.Info($"Loading catalog ({settings.File}) from ({settings.Server})");

            return await _catalogManager.Load<TDb>(HttpService, settings, i_Key);
        }

        public void GetKeyLessUpdates(ProductRemote i_Product)
        {
            _catalogManager.Tree?.ApplyKeyLess(i_Product);
        }

        public IEnumerable<Node> GetAccessibleNodes(string i_Key)
        {
            return _catalogManager.Tree?.Accessible(i_Key) ?? new List<Node>();
        }

        #endregion

        #region Downloads

        public Task DownloadUpdate(AppPackage i_Package, Action<bool> i_IsBusy)
        {
            var destination = CacheFilename(i_Package);
            var info = i_Package.DownloadInfo;

            // A complete copy in the cache is used again.
            if (info.RemoteSize > 0 && File.Exists(destination) && new FileInfo(destination).Length == info.RemoteSize)
            {
                return Task.CompletedTask;
            }

            return Download(i_Package, i_IsBusy, destination);
        }

        public async Task DownloadUpdate(AppPackage i_Package, Action<bool> i_IsBusy, string i_DestinationPath, ProductStates i_PreviousState)
        {
            await Download(i_Package, i_IsBusy, i_DestinationPath);
            i_Package.UpdateStatus(i_PreviousState);
        }

        public Task DownloadCancelUpdate(AppPackage i_Package)
        {
            if (i_Package.DownloadInfo != null && _downloads.TryGetValue(i_Package.DownloadInfo, out var cancellation))
            {
                i_Package.DownloadInfo.IsCanceled = true;
                cancellation.Cancel();
            }

            return Task.CompletedTask;
        }

        private async Task Download(AppPackage i_Package, Action<bool> i_IsBusy, string i_Destination)
        {
            var info = i_Package.DownloadInfo;
            using (var cancellation = new CancellationTokenSource())
            {
                _downloads[info] = cancellation;
                i_IsBusy?.Invoke(true);
                i_Package.UpdateStatus(ProductStates.Downloading);
                try
                {
                    Logger.Info($"Downloading ({info.RemoteLocation}) to ({i_Destination})");
                    await HttpService.Download(info.RemoteLocation, i_Destination, cancellation.Token);
                }
                finally
                {
                    _downloads.TryRemove(info, out _);
                    i_IsBusy?.Invoke(false);
                }
            }
        }

        /// <summary>
        /// Cache path of the offered build: one folder per package identity, the file under its
        /// LocalFilename.
        /// </summary>
        private static string CacheFilename(AppPackage i_Package)
        {
            return Path.Combine(ClrExtensions.ToDownloadCache(), i_Package.Identity.Replace('/', Path.DirectorySeparatorChar), i_Package.DownloadInfo.LocalFilename);
        }

        #endregion

        #region Install, uninstall, open

        public async Task InstallUpdate(AppPackage i_Package, Func<Task> i_UninstallPrevious, ITerminateHostAppWindow i_TerminationWindow)
        {
            var info = i_Package.DownloadInfo;
            var installer = CacheFilename(i_Package);
            if (!File.Exists(installer))
            {
                throw new FileNotFoundException($"The installer of ({i_Package}) is not in the download cache", installer);
            }

            i_Package.UpdateStatus(ProductStates.Installing);

            if (i_Package.IsInstalled && i_Package.InstalledVersion > info.Version && i_UninstallPrevious != null)
            {
                await i_UninstallPrevious();
            }

            AskToCloseHostApp(i_Package, i_TerminationWindow);

            await RunCommand(info.LocalInstallCommand.IsNullOrEmpty() ? $"\"{installer}\"" : info.LocalInstallCommand.Replace("{File}", installer));

            i_Package.RefreshInstalledState();
        }

        public async Task UninstallPackage(AppPackage i_Package, string i_UninstallCommand, bool i_KeepState = true, Action onSuccess = null)
        {
            if (i_UninstallCommand.IsNullOrEmpty())
            {
                throw new InvalidOperationException($"No uninstall command is known for ({i_Package})");
            }

            if (!i_KeepState)
            {
                i_Package.UpdateStatus(ProductStates.Uninstalling);
            }

            try
            {
                await RunCommand(i_UninstallCommand);
            }
            finally
            {
                // Out of Uninstalling before the callback, whose refresh skips a busy catalog; the
                // installed version it reads is re-read after it.
                if (!i_KeepState)
                {
                    i_Package.RevertStatus();
                }
            }

            onSuccess?.Invoke();

            if (!i_KeepState)
            {
                i_Package.RefreshInstalledState();
            }
        }

        public Task OpenPackage(AppPackage i_Package)
        {
            var program = Path.Combine(i_Package.InstallPath, i_Package.IdentifyingFile);
            Process.Start(new ProcessStartInfo(program) { UseShellExecute = true, WorkingDirectory = Path.GetDirectoryName(program) });

            return Task.CompletedTask;
        }

        /// <summary>
        /// While the program of the package runs, the window asks to close it; it is closed for the
        /// user once the program exits. A true result kills the program, closing the window while
        /// it still runs gives up the install.
        /// </summary>
        private static void AskToCloseHostApp(AppPackage i_Package, ITerminateHostAppWindow i_Window)
        {
            if (i_Window == null || i_Package.IdentifyingFile.IsNullOrEmpty())
            {
                return;
            }

            // The updater's own package finds the running updater: the current process is never one to close.
            var self = Process.GetCurrentProcess().Id;
            var running = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(i_Package.IdentifyingFile)).Where(i_X => i_X.Id != self).ToArray();
            if (!running.Any())
            {
                return;
            }

            var context = SynchronizationContext.Current;
            using (var watch = new CancellationTokenSource())
            {
                Task.Run(async () =>
                {
                    while (running.Any(i_X => !i_X.HasExited))
                    {
                        await Task.Delay(500, watch.Token);
                    }

                    if (context != null)
                    {
                        context.Post(i_State => i_Window.Close(), null);
                    }
                    else
                    {
                        i_Window.Close();
                    }
                }, watch.Token);

                var forceClose = i_Window.ShowDialog() == true;
                watch.Cancel();

                foreach (var process in running.Where(i_X => !i_X.HasExited))
                {
                    if (!forceClose)
                    {
                        throw new OperationCanceledException($"({i_Package.DisplayName}) is still running");
                    }

                    process.Kill();
                    process.WaitForExit();
                }
            }
        }

        /// <summary>
        /// Runs a command line through the system's shell and fails unless it exits with 0.
        /// </summary>
        private static async Task RunCommand(string i_Command)
        {
            var startInfo = Environment.OSVersion.Platform == PlatformID.Win32NT
                ? new ProcessStartInfo("cmd.exe", $"/s /c \"{i_Command}\"")
                : new ProcessStartInfo("/bin/sh", $"-c '{i_Command.Replace("'", @"'\''")}'");
            startInfo.UseShellExecute = false;
            startInfo.CreateNoWindow = true;

            Logger.Info($"Running ({i_Command})");
            using (var process = Process.Start(startInfo))
            {
                await Task.Run(() => process.WaitForExit());
                if (process.ExitCode != 0)
                {
                    throw new InvalidOperationException($"({i_Command}) ended with exit code {process.ExitCode}");
                }
            }
        }

        #endregion
    }
}
