using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.DAL.Services;
using HexagonUpdater.Models;
using HexagonUpdater.Models.AccessKeyLocker;
using HexagonUpdater.Models.Enums;
using HexagonUpdater.Models.Interfaces;
using Updater.WPF.Services;
using Xunit;

namespace Updater.WPF.Tests
{
    /// <summary>
    /// The feed file and the news page come from an HttpListener on 127.0.0.1; the user data folder
    /// is pointed at a fresh folder so the downloaded feed file stays in it.
    /// </summary>
    public class WebContentServiceTests : IDisposable
    {
        private static readonly string Folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        private readonly HttpListener _listener = new HttpListener();
        private readonly string _server;

        static WebContentServiceTests()
        {
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Folder, "data"));
        }

        public WebContentServiceTests()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            _server = $"http://127.0.0.1:{((IPEndPoint)probe.LocalEndpoint).Port}/";
            probe.Stop();

            _listener.Prefixes.Add(_server);
            _listener.Start();
            Task.Run(Serve);
        }

        private const string Page = @"<html><body>
<div class='news'><h2>First &amp; best</h2><p> Release notes </p><img src='http://127.0.0.1/one.png'/><a href='http://127.0.0.1/one'>more</a><span>Release</span></div>
<div class='news'><h2>No picture</h2><p>Dropped</p><a href='http://127.0.0.1/two'>more</a><span>Tips</span></div>
<div class='news'><h2>Second</h2><p>Event</p><img src='http://127.0.0.1/three.png'/><a href='events/three'>more</a><span>Events</span></div>
</body></html>";

        private string Feeds => "{\"Feeds\":[{\"Url\":\"" + _server + "news.html\",\"Definition\":{\"Body\":\"//div[@class='news']\",\"Title\":\"h2\",\"Description\":\"p\",\"Image\":\"img/@src\",\"Link\":\"a/@href\",\"Tag\":\"span\"}}]}";

        private async Task Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = await _listener.GetContextAsync(); }
                catch (Exception) { return; }

                var body = Encoding.UTF8.GetBytes(context.Request.Url.AbsolutePath.EndsWith(".json") ? Feeds : Page);
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
        }

        public void Dispose()
        {
            _listener.Close();
        }

        [Fact]
        public async Task ArticlesAreScrapedFromTheFeedPage()
        {
            // GlobalSettings needs WPF, which Mono lacks; the load reads it (for the offline copy)
            // only after the feed table is in place, so without it the load ends there.
            var service = new WebContentService(null);

            await Assert.ThrowsAsync<NullReferenceException>(() => service.LoadFeedConfiguration(new Dal(_server)));
            var articles = await service.GetArticles();

            Assert.Equal(new[] { "First & best", "Second" }, articles.Select(i_X => i_X.Title));
            Assert.Equal("Release notes", articles[0].Description);
            Assert.Equal("http://127.0.0.1/one.png", articles[0].Image);
            Assert.Equal("http://127.0.0.1/one", articles[0].Link);
            Assert.Equal("Release", articles[0].Tag);
            Assert.Equal(_server + "events/three", articles[1].Link);
            Assert.False(service.IsBusy);
        }

        /// <summary>
        /// A catalog served from i_Server; only what the feed loading reads is there.
        /// </summary>
        private class Dal : IUpdaterDal, ICatalogManager, IUpdateManager
        {
            public Dal(string i_Server)
            {
                Catalog = new DefaultCatalogSettings { Server = i_Server };
            }

            public ICatalogManager CatalogManager => this;
            public IHttpService HttpService { get; } = new HttpService(new WebConfiguration());
            public IUpdateManager UpdateManger => this;
            public ICatalogSettings Catalog { get; }
            public IUpdaterDatabase Database => throw new NotSupportedException();
            public DateTime? GetCurrentCatalogTimestamp() => throw new NotSupportedException();
            public ProductRemote GetProduct(string i_Name) => throw new NotSupportedException();
            public IEnumerable<Node> FindByGuid(Guid i_Guid) => throw new NotSupportedException();
            public string GetCatalogFilename() => throw new NotSupportedException();
            public Catalogs GetSelectedCatalog() => throw new NotSupportedException();
            public Task<AppPackageCatalog> InitializeAppPackageCatalog<TDb>(AccessKey i_Key, string i_CatalogUrl, bool i_IsOffline) where TDb : IUpdaterDatabase, new() => throw new NotSupportedException();
            public void GetKeyLessUpdates(ProductRemote i_Product) => throw new NotSupportedException();
            public Task UninstallPackage(AppPackage i_Package, string i_UninstallCommand, bool i_KeepState = true, Action onSuccess = null) => throw new NotSupportedException();
            public Task InstallUpdate(AppPackage i_Package, Func<Task> i_UninstallPrevious, ITerminateHostAppWindow i_TerminationWindow) => throw new NotSupportedException();
            public Task DownloadUpdate(AppPackage i_Package, Action<bool> i_IsBusy) => throw new NotSupportedException();
            public Task DownloadUpdate(AppPackage i_Package, Action<bool> i_IsBusy, string i_DestinationPath, ProductStates i_PreviousState) => throw new NotSupportedException();
            public Task DownloadCancelUpdate(AppPackage i_Package) => throw new NotSupportedException();
            public Task OpenPackage(AppPackage i_Package) => throw new NotSupportedException();
            public IEnumerable<Node> GetAccessibleNodes(string i_Key) => throw new NotSupportedException();
        }
    }
}
