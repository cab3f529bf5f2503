using System.Linq;
using System.Threading.Tasks;
using Cannoli.UniversalSettings;
using HexagonUpdater.DAL;
using HexagonUpdater.DAL.Helpers;
using HexagonUpdater.DAL.LightDb;
using HexagonUpdater.DAL.Services;
using HexagonUpdater.Models;
using HexagonUpdater.Models.AccessKeyLocker;
using HexagonUpdater.Models.Enums;
using Xunit;

namespace HexagonUpdater.Tests
{
    [Collection("updater")]
    public class AccessKeyTests
    {
        private readonly UpdaterFixture _fixture;

        public AccessKeyTests(UpdaterFixture i_Fixture)
        {
            _fixture = i_Fixture;
            _fixture.Reset();
        }

        [Fact]
        public async Task KeyUnlocksItsNodesAsEnteredOrEncrypted()
        {
            var (dal, catalog) = await _fixture.Load();
            Assert.DoesNotContain(catalog.Apps, i_X => i_X.Name == "Secret");

            var nodes = dal.GetAccessibleNodes("K-SECRET").ToList();

            Assert.Equal(new[] { "Main", "Secret", "Sub", "Tool" }, nodes.Select(i_X => i_X.Name).OrderBy(i_X => i_X));
            Assert.Equal("Secret", nodes[0].Name);
            Assert.All(nodes.Skip(1), i_X => Assert.InRange(nodes.IndexOf(i_X._ParentNode), 0, nodes.IndexOf(i_X) - 1));
            Assert.Equal(nodes.Select(i_X => i_X.Id), dal.GetAccessibleNodes(Encryption.Encrypt("K-SECRET")).Select(i_X => i_X.Id));
            Assert.Empty(dal.GetAccessibleNodes("K-OTHER"));
            Assert.Equal("Secret", ProductRemote.ProductRemoteFromNode(nodes.Single(i_X => i_X.Name == "Sub")).Name);

            var (_, unlocked) = await _fixture.Load(Encryption.Encrypt("K-SECRET"));
            Assert.Contains(unlocked.Apps, i_X => i_X.Name == "Secret");
        }

        [Fact]
        public async Task NewerBuildBehindAKeyIsOfferedOnlyWithTheKey()
        {
            UpdaterFixture.WriteVersioned(_fixture.Alpha("alpha.dll"), "2.0");

            var (_, withoutKey) = await _fixture.Load();
            var (dal, withKey) = await _fixture.Load("K-BETA");

            Assert.Equal(ProductStates.PasswordRequired, UpdaterFixture.Package(withoutKey, "Alpha/Release").State);
            var alpha = UpdaterFixture.Package(withKey, "Alpha/Release");
            Assert.Equal(ProductStates.UpdateAvailable, alpha.State);
            Assert.Equal("3.0", alpha.DownloadInfo.RemoteVersion);

            var keyLess = dal.CatalogManager.UpdateManger.GetProduct("Alpha");
            dal.GetKeyLessUpdates(keyLess);
            Assert.Equal("2.0", keyLess.Packages.Single().DownloadInfo.RemoteVersion);
            Assert.Equal(ProductStates.PasswordRequired, keyLess.Packages.Single().State);
        }

        [Fact]
        public void RingGrantsTheFeaturesOfItsKeys()
        {
            var ring = AccessKeyLocker.AccessKey;
            ring.AccessKeys.Clear();
            AccessKeyService.AddEncodedKey(ring, "DevEditMode");
            AccessKeyService.Save(ring);
            ring.AccessKeys.Clear();
            AccessKeyService.Load();

            Assert.True(AccessKey.CanAccess(Encryption.Encrypt("DevEditMode")));
            Assert.False(AccessKey.CanAccess(Encryption.Encrypt("PM_Mode")));
            Assert.Equal(string.Empty, Encryption.Decrypt("DevEditMode"));

            // Only edit mode reaches a catalog other than the basic one.
            var dal = new UpdaterDal(new LightDbCatalogManager(), new WebConfiguration());
            Settings.Set("Catalog", Catalogs.DevCatalog);
            var withKey = dal.GetSelectedCatalog();
            AccessKeyService.RemoveEncodedKey(ring, ring.AccessKeys.Single());
            var withoutKey = dal.GetSelectedCatalog();
            Settings.Set("Catalog", Catalogs.BasicCatalog);

            Assert.False(AccessKey.CanAccess(Encryption.Encrypt("DevEditMode")));
            Assert.Equal(new[] { Catalogs.DevCatalog, Catalogs.BasicCatalog }, new[] { withKey, withoutKey });
        }
    }
}
