using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.Models;
using Xunit;

namespace HexagonUpdater.Tests
{
    [Collection("updater")]
    public class InstallTests
    {
        private readonly UpdaterFixture _fixture;

        public InstallTests(UpdaterFixture i_Fixture)
        {
            _fixture = i_Fixture;
            _fixture.Reset();
        }

        [Fact]
        public async Task InstallRunsTheInstallerAndUninstallItsCommand()
        {
            var (dal, catalog) = await _fixture.Load();
            var alpha = UpdaterFixture.Package(catalog, "Alpha/Release");
            var uninstalls = 0;
            await dal.DownloadUpdate(alpha, null);

            await dal.InstallUpdate(alpha, () => Task.FromResult(++uninstalls), null);

            Assert.Equal(0, uninstalls);
            Assert.Equal(new Version(2, 0, 0, 0), alpha.InstalledVersion);
            Assert.Equal(ProductStates.PasswordRequired, alpha.State);
            // The uninstall command stored under the installed build is found again by the installed version.
            Assert.Equal(alpha.ToSettingsKey(), alpha.ToSettingsKey(alpha.InstalledVersion));

            var succeeded = false;
            await Assert.ThrowsAsync<InvalidOperationException>(() => dal.UninstallPackage(alpha, "exit 3", false, () => succeeded = true));
            Assert.False(succeeded);
            Assert.Equal(ProductStates.PasswordRequired, alpha.State);

            // The callback's refresh needs a catalog that is no longer busy, its key the installed version.
            await dal.UninstallPackage(alpha, alpha.DownloadInfo.LocalUninstallCommand, false, () => succeeded = !catalog.Apps.IsBusy() && alpha.IsInstalled);

            Assert.True(succeeded);
            Assert.False(File.Exists(_fixture.Alpha("alpha.dll")));
            Assert.Equal(ProductStates.NotInstalled, alpha.State);
        }

        [Fact]
        public async Task DowngradeUninstallsTheNewerVersionFirst()
        {
            UpdaterFixture.WriteVersioned(_fixture.Alpha("alpha.dll"), "2.0");
            var (dal, catalog) = await _fixture.Load();
            var alpha = UpdaterFixture.Package(catalog, "Alpha/Release");
            alpha.DownloadInfo = alpha.OtherDownloads.Single();
            await dal.DownloadUpdate(alpha, null);
            var installedWhenUninstalling = new List<bool>();

            await dal.InstallUpdate(alpha, async () =>
            {
                installedWhenUninstalling.Add(File.Exists(_fixture.Alpha("alpha.dll")));
                await dal.UninstallPackage(alpha, alpha.DownloadInfo.LocalUninstallCommand);
            }, null);

            Assert.Equal(new[] { true }, installedWhenUninstalling);
            Assert.Equal(new Version(1, 0, 0, 0), alpha.InstalledVersion);
        }

        [Fact]
        public async Task RunningProgramIsClosedThroughTheWindowOrTheInstallIsGivenUp()
        {
            var (dal, catalog) = await _fixture.Load();
            var alpha = UpdaterFixture.Package(catalog, "Alpha/Release");
            await dal.DownloadUpdate(alpha, null);
            var program = _fixture.Alpha("alpha");
            Directory.CreateDirectory(Path.GetDirectoryName(program));
            File.Copy("/bin/sleep", program, true);

            using (var running = Process.Start(program, "60"))
            {
                await Assert.ThrowsAsync<OperationCanceledException>(() => dal.InstallUpdate(alpha, null, new Window(false)));
                Assert.False(alpha.IsInstalled);

                var window = new Window(true);
                await dal.InstallUpdate(alpha, null, window);

                Assert.True(running.HasExited);
                Assert.Equal(new Version(2, 0, 0, 0), alpha.InstalledVersion);
            }

            // The updater's own package finds the running updater: it is not offered to close.
            alpha.IdentifyingFile = Process.GetCurrentProcess().ProcessName + ".exe";
            await dal.InstallUpdate(alpha, null, new Window(false));
        }

        /// <summary>
        /// Answers the question at once: true asks to force the program closed.
        /// </summary>
        private class Window : ITerminateHostAppWindow
        {
            private readonly bool _forceClose;

            public Window(bool i_ForceClose)
            {
                _forceClose = i_ForceClose;
            }

            public bool? ShowDialog() => _forceClose;

            public void Close()
            {
            }
        }
    }
}
