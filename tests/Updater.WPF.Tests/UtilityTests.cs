using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using HexagonUpdater.Models;
using Updater.WPF.Utilities;
using Updater.WPF.Views.KeysView.Models;
using Xunit;

namespace Updater.WPF.Tests
{
    public class ListExtensionsTests
    {
        [Fact]
        public void AddOrUpdateAddsUnknownAndReplacesChangedProducts()
        {
            var kept = new ProductRemote { Name = "Kept", GroupTag = "a" };
            var changed = new ProductRemote { Name = "Changed", GroupTag = "a" };
            var list = new ObservableCollection<ProductRemote> { kept, changed };

            list.AddOrUpdate(new ProductRemote { Name = "Kept", GroupTag = "a" }, i_X => true, i_X => i_X.Name == "Kept");
            var update = new ProductRemote { Name = "Changed", GroupTag = "b" };
            list.AddOrUpdate(update, i_X => true, i_X => i_X.Name == "Changed");
            var added = new ProductRemote { Name = "New" };
            list.AddOrUpdate(added, i_X => true, i_X => i_X.Name == "New");

            Assert.Same(kept, list[0]);
            Assert.Same(update, list[1]);
            Assert.Same(added, list[2]);
        }

        [Fact]
        public void AddOrUpdateKeepsProductWhoseFilterIsNotMet()
        {
            var busy = new ProductRemote { Name = "Busy", GroupTag = "a" };
            var list = new ObservableCollection<ProductRemote> { busy };

            list.AddOrUpdate(new ProductRemote { Name = "Busy", GroupTag = "b" }, i_X => false, i_X => i_X.Name == "Busy");

            Assert.Same(busy, list.Single());
        }

        [Fact]
        public void TraverseKeyChildrenFindsMatchesAtEveryDepth()
        {
            var deep = new KeyChild { Node = new Node { Name = "match deep" } };
            var tree = new List<KeyChild>
            {
                new KeyChild { Node = new Node { Name = "root" }, KeyChildrenNodes = { new KeyChild { Node = new Node { Name = "mid" }, KeyChildrenNodes = { deep } } } },
                new KeyChild { Node = new Node { Name = "match top" } }
            };

            var found = tree.TraverseKeyChildren(i_X => i_X.Node.Name.StartsWith("match")).Select(i_X => i_X.Node.Name);

            Assert.Equal(new[] { "match top", "match deep" }, found);
        }

        [Fact]
        public void RemoveCompletedLeavesRunningTasks()
        {
            var running = new TaskCompletionSource<bool>().Task;
            var tasks = new List<Task> { Task.CompletedTask, running, Task.FromResult(1) };

            tasks.RemoveCompleted();

            Assert.Same(running, tasks.Single());
        }
    }

    public class PathExtensionsTests
    {
        [Fact]
        public void SeparatorsConvertBothWays()
        {
            Assert.Equal("Product/Config/x64", @"Product\Config\x64".PcToUnix());
            Assert.Equal(@"Product\Config\x64", "Product/Config/x64".UnixToPc());
        }

        [Theory]
        [InlineData(@"C:\Tools\setup.exe /S /norestart", @"C:\Tools\setup.exe")]
        [InlineData(@"C:\Tools\setup.exe", @"C:\Tools\setup.exe")]
        [InlineData(@"""C:\Program Files\Tools\setup.exe"" /S", @"""C:\Program Files\Tools\setup.exe""")]
        [InlineData("uninstall --quiet", "uninstall")]
        [InlineData("<none>", "<none>")]
        public void FileStripArgumentsKeepsTheProgram(string i_Command, string i_Program)
        {
            Assert.Equal(i_Program, i_Command.FileStripArguments());
        }
    }

    public class CodedHelperTests
    {
        [Fact]
        public void EncryptedTextDecryptsBack()
        {
            var key = "InstrumentationKey-0000+/=";

            var cipher = CodedHelper.Encrypt(key);

            Assert.NotEqual(key, cipher);
            Assert.Equal(key, CodedHelper.Decrypt(cipher));
        }

        [Fact]
        public void DecryptOfNonCipherGivesEmpty()
        {
            Assert.Equal(string.Empty, CodedHelper.Decrypt("plain text"));
        }
    }
}
