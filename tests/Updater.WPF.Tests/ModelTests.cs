using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using HexagonUpdater.DAL.Helpers;
using HexagonUpdater.Models;
using LiteDB;
using Updater.WPF.Services;
using Updater.WPF.ViewModels;
using Updater.WPF.Views.KeysView.Models;
using Xunit;
using DownloadInfo = Models.DownloadInfo;

namespace Updater.WPF.Tests
{
    public class GroupServiceTests
    {
        [Fact]
        public void ProductsJoinTheFirstGroupOfTheirTagOrOther()
        {
            var groups = new ProductGroups
            {
                Group = { new ProductGroup { Key = "cad", Label = "Design" }, new ProductGroup { Key = "cad", Label = "Duplicate" } }
            };
            var tagged = new ProductRemote { Name = "Tagged", GroupTag = "cad" };
            var untagged = new ProductRemote { Name = "Untagged", GroupTag = "unknown" };

            new GroupService(null).AssignGroupsToProducts(groups, new AppPackageCatalog { Apps = new[] { tagged, untagged } });

            Assert.Same(groups.Group[0], tagged.Group);
            Assert.Equal("Other", untagged.Group.Key);
            Assert.Equal("Other", untagged.Group.Label);
        }
    }

    public class KeyDisplayTests
    {
        [Fact]
        public void ChildrenLoadLevelByLevelOnExpansion()
        {
            var leaf = new KeyChild { Node = new Node { Name = "Leaf" } };
            var key = new KeyDisplay
            {
                Key = "raw",
                Cache = new List<KeyChild>
                {
                    new KeyChild { Node = new Node { Name = "Branch" }, KeyChildrenNodes = { leaf } },
                    new KeyChild { Node = new Node { Name = "Solo" } }
                },
                KeyNodes = { new KeyChild() }
            };

            key.IsExpanded = true;

            Assert.Equal(new[] { "Branch", "Solo" }, key.KeyNodes.Select(i_X => i_X.Node.Name));
            var branch = key.KeyNodes[0];
            Assert.Null(branch.KeyChildrenNodes.Single().Node);
            Assert.Empty(key.KeyNodes[1].KeyChildrenNodes);

            branch.IsExpanded = true;

            Assert.Same(leaf.Node, branch.KeyChildrenNodes.Single().Node);
        }

        [Fact]
        public void KeyWithoutProductsShowsTheNoProductsEntry()
        {
            var key = new KeyDisplay { Key = "raw", Cache = new List<KeyChild>(), KeyNodes = { new KeyChild() } };

            key.IsExpanded = true;

            Assert.Equal("No products identified", key.KeyNodes.Single().Name);
        }

        [Fact]
        public void StoredKeysAreMaskedAndEnteredOnesQuoted()
        {
            var stored = Encryption.Encrypt("DevEditMode");

            Assert.Equal("XXXXX" + stored.Substring(5), new KeyDisplay { Key = stored }.Name);
            Assert.Equal("\"plain\"", new KeyDisplay { Key = "plain" }.Name);
        }
    }

    public class NotificationHistoryTests
    {
        [Fact]
        public void ToastedBuildIsFoundAgainAndANewBuildIsNot()
        {
            var package = new AppPackage { Identity = "Product/Config", DownloadInfo = new DownloadInfo { RemoteVersion = "2.0" } };
            var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".db");

            try
            {
                using (var database = new LiteDatabase(file))
                {
                    var history = database.GetCollection<NotificationHistory>();
                    history.Insert(NotificationHistory.Create(package));

                    Assert.Equal("Product/Config_2.0", history.FindOne(i_X => i_X.Identity == "Product/Config_2.0")?.Identity);

                    package.DownloadInfo = new DownloadInfo { RemoteVersion = "2.1" };
                    var next = NotificationHistory.Create(package);
                    Assert.Null(history.FindOne(i_X => i_X.Identity == next.Identity));
                }
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
