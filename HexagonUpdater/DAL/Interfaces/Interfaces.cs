using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using HexagonUpdater.Models;
using HexagonUpdater.Models.AccessKeyLocker;
using HexagonUpdater.Models.Enums;
using HexagonUpdater.Models.Interfaces;

namespace HexagonUpdater.DAL.Interfaces
{
    /// <summary>
    /// Catalog, downloads, installs and uninstalls of packages.
    /// </summary>
    public interface IUpdaterDal
    {
        ICatalogManager CatalogManager { get; }
        IHttpService HttpService { get; }

        /// <summary>
        /// Name of the file, beside an offline catalog, that names the catalog file.
        /// </summary>
        string GetCatalogFilename();

        Catalogs GetSelectedCatalog();

        /// <summary>
        /// Fetches the catalog from the server URL or offline folder i_CatalogUrl, reads it with a
        /// TDb and returns the products open to i_Key; null when the catalog could not be fetched.
        /// </summary>
        Task<AppPackageCatalog> InitializeAppPackageCatalog<TDb>(AccessKey i_Key, string i_CatalogUrl, bool i_IsOffline) where TDb : IUpdaterDatabase, new();

        /// <summary>
        /// Offers each package of the product its newest build from open (key-less) nodes only.
        /// </summary>
        void GetKeyLessUpdates(ProductRemote i_Product);

        /// <summary>
        /// Runs the uninstall command; onSuccess runs only when it succeeded. Unless i_KeepState,
        /// the package shows Uninstalling meanwhile and its installed state after.
        /// </summary>
        Task UninstallPackage(AppPackage i_Package, string i_UninstallCommand, bool i_KeepState = true, Action onSuccess = null);

        /// <summary>
        /// Runs the downloaded installer. On a downgrade i_UninstallPrevious runs first; while the
        /// package's program runs, i_TerminationWindow asks the user to close it.
        /// </summary>
        Task InstallUpdate(AppPackage i_Package, Func<Task> i_UninstallPrevious, ITerminateHostAppWindow i_TerminationWindow);

        Task DownloadUpdate(AppPackage i_Package, Action<bool> i_IsBusy);

        /// <summary>
        /// Downloads to i_DestinationPath instead of the cache; the package returns to
        /// i_PreviousState after.
        /// </summary>
        Task DownloadUpdate(AppPackage i_Package, Action<bool> i_IsBusy, string i_DestinationPath, ProductStates i_PreviousState);

        Task DownloadCancelUpdate(AppPackage i_Package);

        Task OpenPackage(AppPackage i_Package);

        /// <summary>
        /// The nodes a key (as entered or as stored) opens, parents before their children.
        /// </summary>
        IEnumerable<Node> GetAccessibleNodes(string i_Key);
    }

    public interface ICatalogManager
    {
        /// <summary>
        /// Null until a catalog was read.
        /// </summary>
        IUpdateManager UpdateManger { get; }

        ICatalogSettings Catalog { get; }

        DateTime? GetCurrentCatalogTimestamp();
    }

    public interface IUpdateManager
    {
        IUpdaterDatabase Database { get; }

        /// <summary>
        /// The product of that name open to the key ring; null when there is none.
        /// </summary>
        ProductRemote GetProduct(string i_Name);

        IEnumerable<Node> FindByGuid(Guid i_Guid);
    }

    public interface IHttpService
    {
        /// <summary>
        /// True when the server of i_Url answers at all.
        /// </summary>
        bool IsNetworkLikelyAvailable(string i_Url);

        Task<bool> RemoteFileExist(string i_Url);

        /// <summary>
        /// Copies a URL or a file path to i_Destination.
        /// </summary>
        Task Download(string i_Source, string i_Destination, CancellationToken i_Token);
    }

    /// <summary>
    /// The window the install shows while the package's program still runs. The install closes
    /// it (through the synchronisation context it was called on) once the program has exited;
    /// a true dialog result asks to force the program closed.
    /// </summary>
    public interface ITerminateHostAppWindow
    {
        bool? ShowDialog();
        void Close();
    }
}
