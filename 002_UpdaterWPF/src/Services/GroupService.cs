using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Cannoli.Services;
using Cannoli.UniversalSettings;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.DAL.Services;
using HexagonUpdater.Models;
using NLog;
using Updater.WPF.Properties;
using Settings = Cannoli.UniversalSettings.Settings;

// ReSharper disable IdentifierTypo

namespace Updater.WPF.Services
{
    /// <summary>
    /// Loads the product group list from the catalog server and attaches a group to every product
    /// in the app catalog.
    /// </summary>
    public class GroupService
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        private readonly GlobalSettings _globalSettings;

        public GroupService(GlobalSettings i_GlobalSettings)
        {
            _globalSettings = i_GlobalSettings;
        }
        public async Task<ProductGroups> LoadConfiguration(IUpdaterDal i_UpdateService)
        {
            // With no update manager there is nothing to load from, so null is returned here,
            // unlike the empty result returned when the download fails.
            if (i_UpdateService.CatalogManager.UpdateManger == null) return null;

            var ioService = new IoService(i_UpdateService.HttpService);

            var groupCatalog = new DefaultRemoteFile
            {
                Server = new DefaultRemoteServer
                {
                    Server = i_UpdateService.CatalogManager.Catalog.Server
                },
                File = "Groups_v3.xml",
                LocalLocation = "Groups_v3.xml".ToUserDataFilename(),
                Query = "?sig=<GROUPS_SAS_TOKEN_PLACEHOLDER>"
            };

            // A failed download yields an empty group list rather than null, so callers can still
            // assign groups, and every product falls back to "Other".
            if (!await ioService.Copy(groupCatalog))
            {
                Logger.Error($@"  Error downloadig {groupCatalog.File}");

                return new ProductGroups();
            }

            var currentGroups = XmlService.Deserialize<ProductGroups>(groupCatalog);

            // SortIndex keeps the order the groups have in the XML file, so the first group gets
            // 0, the second 1, and so on.
            for (int i = 0; i < currentGroups.Group.Count; i++)
            {
                currentGroups.Group[i].SortIndex = i;
            }

            // The offline folder is only refreshed from a live download, never while running
            // offline.
            if (!_globalSettings.IsOffline)
                UpdateOfflineCatalog(groupCatalog);

            return currentGroups;
        }

        /// <summary>
        /// Copies the downloaded groups file into the configured offline folder, creating the
        /// folder first. An empty setting turns this off, and write errors are shown to the user
        /// instead of being thrown.
        /// </summary>
        private static void UpdateOfflineCatalog(DefaultRemoteFile i_GroupCatalog)
        {
            var offlineFolderName = Settings.Get("OfflineCatalogFolder", string.Empty);
            if (offlineFolderName.IsNullOrEmpty()) return;

            var offlineFolder = new DirectoryInfo(offlineFolderName);

            if (!offlineFolder.Exists)
            {
                try
                {
                    offlineFolder.Create();
                }
                catch (System.Exception exception)
                {
                    CannoliMessageBox.Service.ShowError(string.Format(Resources.GroupService_UpdateOfflineCatalog_WriteError, offlineFolderName,  exception.Message));
                    return;
                }
            }

            try
            {
                File.Copy(i_GroupCatalog.File.ToUserDataFilename(), $"{offlineFolderName}\\{i_GroupCatalog.File}", true);
            }
            catch (System.Exception exception)
            {
                CannoliMessageBox.Service.ShowError(string.Format(Resources.GroupService_UpdateOfflineCatalog_WriteError, offlineFolderName,  exception.Message));
            }
        }

        public void AssignGroupsToProducts(ProductGroups i_ProductGroups, AppPackageCatalog i_AppPackageCatalog)
        {
            foreach (var product in i_AppPackageCatalog.Apps)
            {
                // Matching uses the first group whose Key equals the product's GroupTag, so a
                // duplicate key after the first is never picked.
                var group = i_ProductGroups.Group.FirstOrDefault(i_X => i_X.Key == product.GroupTag);
                product.Group = group ?? new ProductGroup
                {
                    Key = "Other",
                    Label = "Other"
                };
            }
        }
    }
}
