using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using HexagonUpdater.DAL.Models;
using HexagonUpdater.Models;
using Xunit;
using DownloadInfo = Models.DownloadInfo;

namespace HexagonUpdater.Tests
{
    [Collection("updater")]
    public class DownloadTests
    {
        private readonly UpdaterFixture _fixture;

        public DownloadTests(UpdaterFixture i_Fixture)
        {
            _fixture = i_Fixture;
            _fixture.Reset();
        }

        [Fact]
        public async Task DownloadGoesToTheCacheOrToTheChosenPlace()
        {
            var (dal, catalog) = await _fixture.Load();
            var alpha = UpdaterFixture.Package(catalog, "Alpha/Release");
            var busy = new List<bool>();

            await dal.DownloadUpdate(alpha, busy.Add);

            Assert.Equal(new[] { true, false }, busy);
            var cached = Path.Combine(ClrExtensions.ToDownloadCache(), "Alpha", "Release", "alpha-2.0.sh");
            Assert.Equal(File.ReadAllText(Path.Combine(_fixture.ServerDir, "alpha-2.0.sh")), File.ReadAllText(cached));

            var chosen = Path.Combine(_fixture.Root, "saved", "installer.sh");
            await dal.DownloadUpdate(alpha, busy.Add, chosen, ProductStates.UpdateAvailable);

            Assert.True(File.Exists(chosen));
            Assert.Equal(ProductStates.UpdateAvailable, alpha.State);
        }

        [Fact]
        public async Task CancelEndsInTaskCanceledAfterMarkingTheDownload()
        {
            var (dal, catalog) = await _fixture.Load();
            var alpha = UpdaterFixture.Package(catalog, "Alpha/Release");
            alpha.DownloadInfo = new DownloadInfo { RemoteLocation = _fixture.Url + "slow.bin", LocalFilename = "slow.bin" };
            _fixture.SlowStarted.Reset();

            var download = dal.DownloadUpdate(alpha, null);
            Assert.True(_fixture.SlowStarted.Wait(10000));
            Assert.Equal(ProductStates.Downloading, alpha.State);
            await dal.DownloadCancelUpdate(alpha);

            await Assert.ThrowsAsync<TaskCanceledException>(() => download);
            Assert.True(alpha.DownloadInfo.IsCanceled);
            Assert.Empty(Directory.GetFiles(ClrExtensions.ToDownloadCache(), "*", SearchOption.AllDirectories));
        }

        [Fact]
        public async Task MissingFileFailsWithWebClientDownloadException()
        {
            var (dal, catalog) = await _fixture.Load();
            var alpha = UpdaterFixture.Package(catalog, "Alpha/Release");
            alpha.DownloadInfo = new DownloadInfo { RemoteLocation = _fixture.Url + "gone.sh", LocalFilename = "gone.sh" };

            await Assert.ThrowsAsync<WebClientDownloadException>(() => dal.DownloadUpdate(alpha, null));

            Assert.Empty(Directory.GetFiles(ClrExtensions.ToDownloadCache(), "*", SearchOption.AllDirectories));
        }
    }
}
