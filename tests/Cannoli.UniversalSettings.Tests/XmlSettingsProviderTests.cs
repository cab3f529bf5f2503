using System;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Xunit;

namespace Cannoli.UniversalSettings.Tests
{
    public enum Catalogs { BasicCatalog, OfflineCatalog }

    public class Proxy
    {
        public string Server { get; set; }
        public int Port { get; set; }
    }

    public class XmlSettingsProviderTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));

        private XmlSettingsProvider NewProvider(XmlSettingsProvider.LoadSafeties i_Safety = XmlSettingsProvider.LoadSafeties.ThrowOnBadXml)
        {
            return new XmlSettingsProvider
            {
                LoadSafety = i_Safety,
                Repository = new SettingsRepository { FileName = Path.Combine(_folder, "settings.xml") }
            };
        }

        public void Dispose()
        {
            if (Directory.Exists(_folder))
                Directory.Delete(_folder, true);
        }

        [Fact]
        public void TypedValuesSurviveSaveAndLoad()
        {
            var provider = NewProvider();
            provider.Set("Count", 42);
            provider.Set("Enabled", true);
            provider.Set("Ratio", 0.25);
            provider.Set("Title", "a <b> & c");
            provider.Set("Day", DayOfWeek.Friday);
            provider.Set("Catalog", Catalogs.BasicCatalog);
            provider.Set("Catalog", Catalogs.OfflineCatalog);
            provider.Set("Proxy", new Proxy { Server = "localhost", Port = 8080 });
            provider.Save();
            Assert.Empty(provider.ParseErrors);

            var loaded = NewProvider();
            loaded.Load();
            Assert.Equal(42, loaded.Get("Count", 0));
            Assert.True(loaded.Get("Enabled", false));
            Assert.Equal(0.25, loaded.Get("Ratio", 0.0));
            Assert.Equal("a <b> & c", loaded.Get<string>("Title"));
            Assert.Equal(DayOfWeek.Friday, loaded.Get("Day", DayOfWeek.Monday));
            Assert.Equal(Catalogs.OfflineCatalog, loaded.Get("Catalog", Catalogs.BasicCatalog));
            var proxy = loaded.Get<Proxy>("Proxy");
            Assert.Equal("localhost", proxy.Server);
            Assert.Equal(8080, proxy.Port);
            Assert.Single(XDocument.Load(Path.Combine(_folder, "settings.xml")).Root.Elements("catalog"));
        }

        private const string BrokenFile = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<config>\n  <a>1</a>\n  <b>2\n  <a>3</a>\n</config>\n";

        [Theory]
        [InlineData(XmlSettingsProvider.LoadSafeties.None, 0, 1)]
        [InlineData(XmlSettingsProvider.LoadSafeties.SafeLoad, 1, 1)]
        [InlineData(XmlSettingsProvider.LoadSafeties.Validate, 1, 2)]
        public void BrokenFileIsReportedByMode(XmlSettingsProvider.LoadSafeties i_Safety, int i_ExpectedA, int i_ExpectedErrors)
        {
            Directory.CreateDirectory(_folder);
            File.WriteAllText(Path.Combine(_folder, "settings.xml"), BrokenFile);
            var provider = NewProvider(i_Safety);

            provider.Load();

            Assert.Equal(i_ExpectedA, provider.Get("a", 0));
            Assert.Equal(0, provider.Get("b", 0));
            Assert.Equal(i_ExpectedErrors, provider.ParseErrors.Count);
            Assert.All(provider.ParseErrors, e => Assert.Equal(Path.Combine(_folder, "settings.xml"), e.Source));
            var first = provider.ParseErrors[0];
            if (i_Safety == XmlSettingsProvider.LoadSafeties.None)
            {
                Assert.IsAssignableFrom<XmlException>(first.Exception);
                return;
            }

            Assert.Equal(4, first.LineNumber);
            Assert.Equal("  <b>2", first.Line);
            if (i_Safety == XmlSettingsProvider.LoadSafeties.Validate)
                Assert.Contains("(a)", provider.ParseErrors[1].Message);
        }

        [Fact]
        public void BrokenFileThrowsByDefault()
        {
            Directory.CreateDirectory(_folder);
            File.WriteAllText(Path.Combine(_folder, "settings.xml"), BrokenFile);

            Assert.ThrowsAny<XmlException>(() => NewProvider().Load());
        }

        [Fact]
        public void GetFallsBackToDefaultOrConverts()
        {
            var provider = NewProvider();
            provider.Set("Frequency", "3");
            provider.Set("State", "OfflineCatalog");
            provider.Set("Word", "abc");

            Assert.Equal(7, provider.Get("Missing", 7));
            Assert.Equal(5, provider.Get("Word", 5));
            Assert.Equal(9, provider.Get("not a name", 9));
            Assert.Equal(Catalogs.BasicCatalog, provider.Get("Word", Catalogs.BasicCatalog));
            Assert.Equal(3, provider.Get("Frequency", 0));
            Assert.Equal(Catalogs.OfflineCatalog, provider.Get("State", Catalogs.BasicCatalog));
        }

        [Fact]
        public void KeysIgnoreCaseForContainsAndRemove()
        {
            var provider = NewProvider();
            provider.Set("Width", 10);
            provider.Set("width", 20);
            provider.Set("Catalog", Catalogs.OfflineCatalog);

            Assert.Equal(20, provider.Get("WIDTH", 0));
            Assert.True(provider.Contains("CATALOG"));
            Assert.False(provider.Contains("Height"));
            Assert.True(provider.Remove("catalog"));
            Assert.False(provider.Contains("Catalog"));
            Assert.True(provider.Remove("Catalog"));
        }
    }
}
