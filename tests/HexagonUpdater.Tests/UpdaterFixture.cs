using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Reflection.Emit;
using System.Threading;
using System.Threading.Tasks;
using HexagonUpdater.DAL;
using HexagonUpdater.DAL.LightDb;
using HexagonUpdater.DAL.Models;
using HexagonUpdater.Models;
using HexagonUpdater.Models.AccessKeyLocker;
using LiteDB;
using Xunit;
using DownloadInfo = Models.DownloadInfo;

namespace HexagonUpdater.Tests
{
    [CollectionDefinition("updater")]
    public class UpdaterCollection : ICollectionFixture<UpdaterFixture>
    {
    }

    /// <summary>
    /// A catalog server on 127.0.0.1 (an HttpListener over a folder), the catalog the tests
    /// publish on it, and data folders, download cache and install folders under one temp folder.
    /// Packages: Alpha/Release (1.0 baseline, 2.0; 3.0 behind key K-BETA), Lib/Core (1.5, 2.5),
    /// Gamma/App (1.0, needs Lib/Core 2.0, optionally Alpha/Release [1.0,3.0)), and the product
    /// Secret behind key K-SECRET. Installers are shell scripts that copy a versioned file.
    /// </summary>
    public sealed class UpdaterFixture : IDisposable
    {
        public const string CatalogFile = "Catalog_v5.db";
        public static readonly DateTime Published = new DateTime(2024, 5, 1, 12, 0, 0, DateTimeKind.Utc);

        private readonly HttpListener _listener = new HttpListener();

        public UpdaterFixture()
        {
            Root = Path.Combine(Path.GetTempPath(), "HexagonUpdaterTests-" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"));
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "data"));
            ServerDir = Directory.CreateDirectory(Path.Combine(Root, "server")).FullName;
            Staging = Directory.CreateDirectory(Path.Combine(Root, "staging")).FullName;
            InstallDir = Path.Combine(Root, "install");

            foreach (var version in new[] { "1.0", "2.0", "3.0" })
            {
                WriteVersioned(Path.Combine(Staging, version, "alpha.dll"), version);
                WriteInstaller($"alpha-{version}.sh", Path.Combine(Staging, version, "alpha.dll"), Alpha("alpha.dll"));
            }

            WriteVersioned(Path.Combine(Staging, "2.5", "lib.dll"), "2.5");
            File.WriteAllText(Path.Combine(ServerDir, "slow.bin"), new string('x', 1 << 20));

            var port = FreePort();
            Url = $"http://127.0.0.1:{port}/";
            _listener.Prefixes.Add(Url);
            _listener.Start();
            Task.Run(Serve);

            Publish(Path.Combine(ServerDir, CatalogFile), CatalogNodes());
        }

        public string Root { get; }
        public string ServerDir { get; }
        public string Staging { get; }
        public string InstallDir { get; }
        public string Url { get; }

        /// <summary>
        /// Set when the server starts sending slow.bin.
        /// </summary>
        public ManualResetEventSlim SlowStarted { get; } = new ManualResetEventSlim();

        public string Alpha(string i_File) => Path.Combine(InstallDir, "alpha", i_File);

        public string Lib(string i_File) => Path.Combine(InstallDir, "lib", i_File);

        /// <summary>
        /// A fresh start: nothing installed, an empty download cache.
        /// </summary>
        public void Reset()
        {
            if (Directory.Exists(InstallDir))
            {
                Directory.Delete(InstallDir, true);
            }

            ClrExtensions.DownloadCacheLocation = Path.Combine(Root, "cache", Guid.NewGuid().ToString("N"));
        }

        public async Task<(UpdaterDal Dal, AppPackageCatalog Catalog)> Load(params string[] i_Keys)
        {
            var dal = new UpdaterDal(new LightDbCatalogManager(), new WebConfiguration());
            var catalog = await dal.InitializeAppPackageCatalog<LiteDbDataAccessLayer>(new AccessKey { AccessKeys = i_Keys.ToList() }, Url, false);

            return (dal, catalog);
        }

        public static AppPackage Package(AppPackageCatalog i_Catalog, string i_Identity) =>
            i_Catalog.Apps.SelectMany(i_X => i_X.Packages).Single(i_X => i_X.Identity == i_Identity);

        public IEnumerable<Node> CatalogNodes()
        {
            var alpha = NewNode("Alpha", null, new NodeMetaData { GroupTag = "Tools" });
            yield return alpha;
            yield return NewNode("Release", alpha, AlphaMeta(Download("1.0", true), Download("2.0")));
            yield return NewNode("Release", alpha, AlphaMeta(Download("3.0")), "K-BETA");

            var lib = NewNode("Lib", null, new NodeMetaData());
            yield return lib;
            var libMeta = new NodeMetaData { InstallPath = Path.Combine(InstallDir, "lib"), IdentifyingFile = "lib.dll" };
            libMeta.DownloadInfos.AddRange(new[] { Download("1.5", i_Name: "lib"), Download("2.5", i_Name: "lib") });
            yield return NewNode("Core", lib, libMeta);

            var gamma = NewNode("Gamma", null, new NodeMetaData());
            yield return gamma;
            var app = Download("1.0", i_Name: "gamma");
            app.ObjectProperties["PrerequisiteRequired"] = new PreReqSet { Files = { new PreReqFile { Name = "Lib/Core", Version = "2.0" } } };
            app.ObjectProperties["PrerequisiteOptional"] = new PreReqSet { Files = { new PreReqFile { Name = "Alpha/Release", Version = "[1.0,3.0)" } } };
            yield return NewNode("App", gamma, new NodeMetaData { InstallPath = Path.Combine(InstallDir, "gamma"), IdentifyingFile = "gamma.dll", DownloadInfos = { app } });

            var secret = NewNode("Secret", null, new NodeMetaData(), "K-SECRET");
            yield return secret;
            yield return NewNode("Main", secret, new NodeMetaData { DownloadInfos = { Download("1.0") } });
            var folder = NewNode("Sub", secret, new NodeMetaData());
            yield return folder;
            yield return NewNode("Tool", folder, new NodeMetaData { DownloadInfos = { Download("1.0") } });
        }

        public static Node NewNode(string i_Name, Node i_Parent, NodeMetaData i_Meta, params string[] i_Keys) => new Node
        {
            Id = Guid.NewGuid(),
            ParentGuid = i_Parent?.Id ?? Guid.Empty,
            Name = i_Name,
            MetaData = i_Meta,
            AccessKeys = i_Keys.Select(HexagonUpdater.DAL.Helpers.Encryption.Encrypt).ToList()
        };

        /// <summary>
        /// Writes a catalog file: the nodes and the catalog's global properties.
        /// </summary>
        public static void Publish(string i_File, IEnumerable<Node> i_Nodes)
        {
            // Written in memory and saved as one self-contained file, as a catalog is published.
            var data = new MemoryStream();
            using (var db = new LiteDatabase(data, LiteDbDataAccessLayer.Mapper))
            {
                db.GetCollection<Node>().InsertBulk(i_Nodes);
                db.GetCollection<GlobalProperties>().Insert(new GlobalProperties
                {
                    Timestamp = Published,
                    Properties = { ["GlobalApplicationInsightsKey"] = "none" }
                });
            }

            File.WriteAllBytes(i_File, data.ToArray());
        }

        private NodeMetaData AlphaMeta(params DownloadInfo[] i_Downloads)
        {
            var meta = new NodeMetaData { DisplayName = "Alpha", InstallPath = Path.Combine(InstallDir, "alpha"), IdentifyingFile = "alpha.dll" };
            foreach (var download in i_Downloads)
            {
                download.LocalUninstallCommand = $"rm '{Alpha("alpha.dll")}'";
                meta.DownloadInfos.Add(download);
            }

            return meta;
        }

        private static DownloadInfo Download(string i_Version, bool i_IsBaseline = false, string i_Name = "alpha") => new DownloadInfo
        {
            Version = Version.Parse(i_Version),
            RemoteVersion = i_Version,
            DisplayName = "build " + i_Version,
            LocalFilename = $"{i_Name}-{i_Version}.sh",
            RemoteLocation = $"{i_Name}-{i_Version}.sh",
            LocalInstallCommand = "sh \"{File}\"",
            IsaBaseLine = i_IsBaseline
        };

        /// <summary>
        /// An installer script that copies i_Source to i_Target.
        /// </summary>
        private void WriteInstaller(string i_Name, string i_Source, string i_Target)
        {
            File.WriteAllText(Path.Combine(ServerDir, i_Name), $"mkdir -p '{Path.GetDirectoryName(i_Target)}' && cp '{i_Source}' '{i_Target}'\n");
        }

        /// <summary>
        /// An assembly whose file version is i_Version, as an identifying file.
        /// </summary>
        public static void WriteVersioned(string i_Path, string i_Version)
        {
            var folder = Directory.CreateDirectory(Path.GetDirectoryName(i_Path)).FullName;
            var name = new AssemblyName(Path.GetFileNameWithoutExtension(i_Path)) { Version = Version.Parse(i_Version) };
            var builder = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, folder);
            builder.SetCustomAttribute(new CustomAttributeBuilder(typeof(AssemblyFileVersionAttribute).GetConstructor(new[] { typeof(string) }), new object[] { i_Version }));
            builder.DefineVersionInfoResource();
            builder.DefineDynamicModule(name.Name, Path.GetFileName(i_Path));
            builder.Save(Path.GetFileName(i_Path));
        }

        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            return port;
        }

        private async Task Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = await _listener.GetContextAsync();
                }
                catch (Exception)
                {
                    return;
                }

                _ = Task.Run(() => Answer(context));
            }
        }

        private async Task Answer(HttpListenerContext i_Context)
        {
            var response = i_Context.Response;
            try
            {
                var file = Path.Combine(ServerDir, Uri.UnescapeDataString(i_Context.Request.Url.AbsolutePath.TrimStart('/')));
                if (!File.Exists(file))
                {
                    response.StatusCode = 404;
                    return;
                }

                var bytes = File.ReadAllBytes(file);
                response.ContentLength64 = bytes.Length;
                if (i_Context.Request.HttpMethod == "HEAD")
                {
                    return;
                }

                var slow = Path.GetFileName(file) == "slow.bin";
                for (var offset = 0; offset < bytes.Length; offset += 4096)
                {
                    await response.OutputStream.WriteAsync(bytes, offset, Math.Min(4096, bytes.Length - offset));
                    if (slow)
                    {
                        await response.OutputStream.FlushAsync();
                        SlowStarted.Set();
                        await Task.Delay(20);
                    }
                }
            }
            catch (Exception)
            {
                // the client went away
            }
            finally
            {
                try
                {
                    response.Close();
                }
                catch (Exception)
                {
                    // already broken off
                }
            }
        }

        public void Dispose()
        {
            _listener.Close();
            try
            {
                Directory.Delete(Root, true);
            }
            catch (IOException)
            {
                // a file still in use stays in the temp folder
            }
        }
    }
}
