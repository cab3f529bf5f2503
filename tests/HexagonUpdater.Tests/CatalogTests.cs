using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Cannoli.UniversalSettings;
using HexagonUpdater.DAL;
using HexagonUpdater.DAL.LightDb;
using HexagonUpdater.DAL.Services;
using HexagonUpdater.Models;
using HexagonUpdater.Models.AccessKeyLocker;
using Xunit;

namespace HexagonUpdater.Tests
{
    [Collection("updater")]
    public class CatalogTests
    {
        private readonly UpdaterFixture _fixture;

        public CatalogTests(UpdaterFixture i_Fixture)
        {
            _fixture = i_Fixture;
            _fixture.Reset();
        }

        [Fact]
        public async Task OnlineCatalogGivesTheOpenProductsWithTheirInstalledState()
        {
            UpdaterFixture.WriteVersioned(_fixture.Alpha("alpha.dll"), "1.0");

            var (dal, catalog) = await _fixture.Load();

            Assert.Equal(new[] { "Alpha", "Gamma", "Lib" }, catalog.Apps.Select(i_X => i_X.Name).OrderBy(i_X => i_X));
            var alpha = UpdaterFixture.Package(catalog, "Alpha/Release");
            Assert.Equal(new Version(1, 0, 0, 0), alpha.InstalledVersion);
            Assert.Equal(ProductStates.UpdateAvailable, alpha.State);
            Assert.True(alpha.IsUpdatePending);
            Assert.Equal(new Version(2, 0, 0, 0), alpha.DownloadInfo.Version);
            Assert.Equal(_fixture.Url + "alpha-2.0.sh", alpha.DownloadInfo.RemoteLocation);
            Assert.Equal(new Version(1, 0, 0, 0), alpha.BaselineDownloadInfo.Version);
            Assert.Equal(new[] { alpha.BaselineDownloadInfo }, alpha.OtherDownloads);
            Assert.Single(catalog.Apps.Single(i_X => i_X.Name == "Alpha").InstalledPackages);

            var lib = UpdaterFixture.Package(catalog, "Lib/Core");
            Assert.False(lib.IsInstalled);
            Assert.Equal(ProductStates.NotInstalled, lib.State);

            Assert.Equal(UpdaterFixture.CatalogFile, dal.CatalogManager.Catalog.File);
            Assert.Equal(UpdaterFixture.Published, dal.CatalogManager.GetCurrentCatalogTimestamp()?.ToUniversalTime());
            Assert.Equal("none", dal.CatalogManager.UpdateManger.Database.ReadAll<HexagonUpdater.DAL.Models.GlobalProperties>().Single()
                                    .Properties.GetValueOrDefault("GlobalApplicationInsightsKey", string.Empty));
            Assert.NotNull(dal.CatalogManager.UpdateManger.GetProduct("Alpha"));
            Assert.Null(dal.CatalogManager.UpdateManger.GetProduct("Secret"));
        }

        [Fact]
        public async Task OfflineFolderCatalogIsTheFileItsSettingsName()
        {
            var folder = Directory.CreateDirectory(Path.Combine(_fixture.Root, "offline")).FullName;
            var nodes = _fixture.CatalogNodes().ToList();
            UpdaterFixture.Publish(Path.Combine(folder, "Shared.db"), nodes.Where(i_X => i_X.Name == "Lib" || i_X.Name == "Core"));
            var dal = new UpdaterDal(new LightDbCatalogManager(), new WebConfiguration());
            JsonService.Serialize(new DefaultCatalogSettings { Server = folder, File = "Shared.db" }, Path.Combine(folder, dal.GetCatalogFilename()));
            File.WriteAllText(Path.Combine(folder, "lib-2.5.sh"), "offline installer");

            var catalog = await dal.InitializeAppPackageCatalog<LiteDbDataAccessLayer>(new AccessKey(), folder, true);

            Assert.Equal("Lib", catalog.Apps.Single().Name);
            Assert.Equal(folder, dal.CatalogManager.Catalog.Server);
            var lib = UpdaterFixture.Package(catalog, "Lib/Core");
            await dal.DownloadUpdate(lib, null);
            Assert.Equal("offline installer", File.ReadAllText(Path.Combine(ClrExtensions.ToDownloadCache(), "Lib", "Core", "lib-2.5.sh")));
        }

        [Fact]
        public async Task CatalogThatCannotBeFetchedGivesNullAndKeepsThePreviousOne()
        {
            var (dal, _) = await _fixture.Load();

            var missing = await dal.InitializeAppPackageCatalog<LiteDbDataAccessLayer>(new AccessKey(), _fixture.Url + "nowhere", false);

            Assert.Null(missing);
            Assert.Equal(_fixture.Url, dal.CatalogManager.Catalog.Server);
            Assert.NotNull(dal.CatalogManager.UpdateManger.GetProduct("Alpha"));
        }

        [Fact]
        public async Task SubscriptionIsReadBackFromTheSettings()
        {
            UpdaterFixture.WriteVersioned(_fixture.Alpha("alpha.dll"), "1.0");
            Settings.Set<bool?>("NotificationSubscriptions", $"Subscription-{"Alpha/Release".NormalizeForKey()}", false);

            var (_, catalog) = await _fixture.Load();
            var alpha = UpdaterFixture.Package(catalog, "Alpha/Release");

            Assert.False(alpha.SubscribeToNotifications);
            Assert.False(alpha.IsUpdatePending);
            Settings.Remove("NotificationSubscriptions", $"Subscription-{"Alpha/Release".NormalizeForKey()}");
        }
    }
}
