using System;
using System.IO;
using System.Threading.Tasks;
using HexagonUpdater.DAL.Services;
using HexagonUpdater.Models;
using Xunit;

namespace HexagonUpdater.Tests
{
    [Collection("updater")]
    public class RuleTests
    {
        private readonly UpdaterFixture _fixture;

        public RuleTests(UpdaterFixture i_Fixture)
        {
            _fixture = i_Fixture;
        }

        [Theory]
        [InlineData("1.2.0.0", "1.2", true)]
        [InlineData("1.2.0.1", "[1.2]", false)]
        [InlineData("2.0", "[1.0,2.0)", false)]
        [InlineData("2.0", "(1.0,2.0]", true)]
        [InlineData("1.0", "(1.0,)", false)]
        [InlineData("0.1", "(,3)", true)]
        [InlineData("9.9", "", true)]
        public void VersionRangesCompareAllFourParts(string i_Version, string i_Range, bool i_InRange)
        {
            Assert.Equal(i_InRange, PackageVersionRangeService.InRange(Version.Parse(i_Version), i_Range));
        }

        [Fact]
        public void RevertStatusReturnsToTheStateBeforeTheLastUpdate()
        {
            var package = new AppPackage();
            package.UpdateStatus(ProductStates.UpdateAvailable);
            package.UpdateStatus(ProductStates.Downloading);

            package.RevertStatus();

            Assert.Equal(ProductStates.UpdateAvailable, package.State);
        }

        [Fact]
        public async Task GroupsFileIsFetchedAndReadInOrder()
        {
            File.WriteAllText(Path.Combine(_fixture.ServerDir, "Groups_v3.xml"),
                              "<ProductGroups><Group Key=\"Tools\" Label=\"Tools\" /><Group Key=\"Libs\" Label=\"Libraries\" /></ProductGroups>");
            var (dal, _) = await _fixture.Load();
            var io = new IoService(dal.HttpService);
            var file = new DefaultRemoteFile
            {
                Server = new DefaultRemoteServer { Server = _fixture.Url },
                File = "Groups_v3.xml",
                LocalLocation = "Groups_v3.xml".ToUserDataFilename()
            };

            Assert.True(await io.Copy(file));
            var groups = XmlService.Deserialize<ProductGroups>(file);

            Assert.Equal(new[] { "Tools", "Libs" }, groups.Group.ConvertAll(i_X => i_X.Key));
            Assert.Equal("Libraries", groups.Group[1].Label);
            Assert.False(await io.Copy(new DefaultRemoteFile { Server = file.Server, File = "Missing.xml", LocalLocation = file.LocalLocation }));
        }
    }
}
