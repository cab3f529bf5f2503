using System.Linq;
using System.Threading.Tasks;
using HexagonUpdater.Models;
using Xunit;

namespace HexagonUpdater.Tests
{
    /// <summary>
    /// Gamma/App requires Lib/Core 2.0 or later and takes Alpha/Release [1.0,3.0) as an option,
    /// evaluated as the associated-updates dialog does.
    /// </summary>
    [Collection("updater")]
    public class PrerequisiteTests
    {
        private readonly UpdaterFixture _fixture;

        public PrerequisiteTests(UpdaterFixture i_Fixture)
        {
            _fixture = i_Fixture;
            _fixture.Reset();
        }

        private static PackageVersionRangeService Evaluate(AppPackageCatalog i_Catalog, PreReqFile i_File)
        {
            var installed = i_Catalog.Apps.SelectMany(i_X => i_X.InstalledPackages).Where(i_X => i_X.Identity.StartsWith(i_File.Name)).OrderByDescending(i_X => i_X.InstalledVersion).FirstOrDefault();

            return new PackageVersionRangeService(installed, i_File.ToValidAppPackages(i_Catalog.Apps), i_File);
        }

        [Fact]
        public async Task MissingRequiredPrerequisiteIsToBeInstalled()
        {
            UpdaterFixture.WriteVersioned(_fixture.Lib("lib.dll"), "1.5");
            UpdaterFixture.WriteVersioned(System.IO.Path.Combine(_fixture.InstallDir, "gamma", "gamma.dll"), "1.0");
            var (_, catalog) = await _fixture.Load();
            var gamma = UpdaterFixture.Package(catalog, "Gamma/App");

            var required = Evaluate(catalog, gamma.PrerequisitesRequired.Files.Single());

            Assert.True(gamma.HasPrerequisites);
            Assert.True(gamma.IsNotSatisfied);
            Assert.False(required.IsSatisfied);
            Assert.False(required.VersionNotFound);
            Assert.Equal("Lib/Core", required.RequiredPackage.Identity);
            Assert.Null(required.Package);
        }

        [Fact]
        public async Task OptionalPrerequisiteRecommendsTheNewestBuildInRange()
        {
            var (_, catalog) = await _fixture.Load();
            var gamma = UpdaterFixture.Package(catalog, "Gamma/App");

            var optional = Evaluate(catalog, gamma.PrerequisitesOptional.Files.Single());
            var outOfReach = Evaluate(catalog, new PreReqFile { Name = "Alpha/Release", Version = "[3.0,)" });

            Assert.Equal("2.0", optional.RecommendedPackage.DownloadInfo.RemoteVersion);
            Assert.False(gamma.IsNotSatisfied);
            Assert.True(outOfReach.VersionNotFound);
            Assert.Null(outOfReach.RecommendedPackage);
        }

        [Fact]
        public async Task InstalledVersionInRangeSatisfies()
        {
            UpdaterFixture.WriteVersioned(_fixture.Lib("lib.dll"), "2.5");
            UpdaterFixture.WriteVersioned(System.IO.Path.Combine(_fixture.InstallDir, "gamma", "gamma.dll"), "1.0");
            var (_, catalog) = await _fixture.Load();
            var gamma = UpdaterFixture.Package(catalog, "Gamma/App");
            var file = gamma.PrerequisitesRequired.Files.Single();

            var required = Evaluate(catalog, file);
            file.Conditions.Add("(,2.5)");
            var conditioned = Evaluate(catalog, file);

            Assert.False(gamma.IsNotSatisfied);
            Assert.True(required.IsSatisfied);
            Assert.True(required.ConditionsMet);
            Assert.Equal("Lib/Core", required.Package.Identity);
            Assert.Null(required.RequiredPackage);
            Assert.False(conditioned.ConditionsMet);
        }
    }
}
