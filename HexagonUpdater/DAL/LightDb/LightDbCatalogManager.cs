using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using HexagonUpdater.DAL.Helpers;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.DAL.Models;
using HexagonUpdater.DAL.Services;
using HexagonUpdater.Models;
using HexagonUpdater.Models.AccessKeyLocker;
using HexagonUpdater.Models.Interfaces;

namespace HexagonUpdater.DAL.LightDb
{
    /// <summary>
    /// The current catalog: where it came from, its timestamp and its tree.
    /// </summary>
    public class LightDbCatalogManager : ICatalogManager
    {
        private DateTime? _timestamp;

        public IUpdateManager UpdateManger => Tree;

        public ICatalogSettings Catalog { get; private set; }

        internal CatalogTree Tree { get; private set; }

        public DateTime? GetCurrentCatalogTimestamp() => _timestamp;

        /// <summary>
        /// Copies the catalog file from i_Settings to the user's data folder and reads it; null
        /// when it could not be copied, and the catalog read before stays.
        /// </summary>
        internal async Task<AppPackageCatalog> Load<TDb>(IHttpService i_HttpService, DefaultCatalogSettings i_Settings, AccessKey i_Ring)
            where TDb : IUpdaterDatabase, new()
        {
            var file = new DefaultRemoteFile
            {
                Server = new DefaultRemoteServer { Server = i_Settings.Server },
                File = i_Settings.File,
                LocalLocation = i_Settings.File.ToUserDataFilename()
            };

            if (!await new IoService(i_HttpService).Copy(file))
            {
                return null;
            }

            var tree = new CatalogTree(new TDb { Filename = file.LocalLocation }, i_Ring, i_Settings.Server);
            var catalog = tree.BuildCatalog();

            Catalog = i_Settings;
            Tree = tree;
            _timestamp = tree.Database.ReadAll<GlobalProperties>().FirstOrDefault()?.Timestamp;

            return catalog;
        }
    }

    /// <summary>
    /// The node tree of one catalog file, with the key ring it was read for.
    /// </summary>
    internal class CatalogTree : IUpdateManager
    {
        private readonly List<Node> _nodes;
        private readonly HashSet<string> _ring;

        public CatalogTree(IUpdaterDatabase i_Database, AccessKey i_Ring, string i_Server)
        {
            Database = i_Database;
            _ring = Ciphers(i_Ring?.AccessKeys ?? new List<string>());
            _nodes = i_Database.ReadAll<Node>().ToList();

            var byId = _nodes.ToDictionary(i_X => i_X.Id);
            foreach (var node in _nodes)
            {
                if (byId.TryGetValue(node.ParentGuid, out var parent) && parent != node)
                {
                    node._ParentNode = parent;
                    parent.Children.Add(node);
                }

                foreach (var download in node.MetaData?.DownloadInfos ?? new List<global::Models.DownloadInfo>())
                {
                    download.Version = download.Version.Normalize();
                    download.ParentGuid = node.Id;
                    download.RemoteLocation = Resolve(i_Server, download.RemoteLocation);
                }
            }
        }

        public IUpdaterDatabase Database { get; }

        private IEnumerable<Node> Roots => _nodes.Where(i_X => i_X._ParentNode == null);

        public ProductRemote GetProduct(string i_Name)
        {
            var root = Roots.FirstOrDefault(i_X => i_X.Name == i_Name);

            return root == null ? null : Build(root, i_X => IsOpen(i_X, _ring));
        }

        public IEnumerable<Node> FindByGuid(Guid i_Guid) => _nodes.Where(i_X => i_X.Id == i_Guid).ToList();

        internal AppPackageCatalog BuildCatalog()
        {
            var catalog = new AppPackageCatalog();
            var apps = Roots.Select(i_X => Build(i_X, i_N => IsOpen(i_N, _ring))).Where(i_X => i_X != null).ToList();
            foreach (var package in apps.SelectMany(i_X => i_X.Packages))
            {
                package.Catalog = catalog;
            }

            catalog.Apps = apps;

            return catalog;
        }

        /// <summary>
        /// Offers each package of i_Product only the builds of nodes open without any key.
        /// </summary>
        internal void ApplyKeyLess(ProductRemote i_Product)
        {
            var none = new HashSet<string>();
            foreach (var package in i_Product.Packages)
            {
                var nodes = _nodes.Where(i_X => i_X.HasAvailableDownloads && string.Equals(i_X.Identity, package.Identity, StringComparison.OrdinalIgnoreCase)).ToList();
                package.LockedNewest = nodes.Where(i_X => !IsOpen(i_X, none)).SelectMany(i_X => i_X.MetaData.DownloadInfos).Max(i_X => i_X.Version);
                package.SetDownloads(nodes.Where(i_X => IsOpen(i_X, none)).SelectMany(i_X => i_X.MetaData.DownloadInfos));
            }
        }

        /// <summary>
        /// The nodes that carry the key, and the nodes below them that no other key locks.
        /// </summary>
        internal IEnumerable<Node> Accessible(string i_Key)
        {
            var ring = Ciphers(new[] { i_Key });

            return _nodes.Where(i_X => i_X.AccessKeys.Any(ring.Contains) && (i_X._ParentNode == null || !IsOpenTo(i_X._ParentNode, ring)))
                         .SelectMany(i_X => Below(i_X, ring))
                         .ToList();
        }

        private static IEnumerable<Node> Below(Node i_Node, HashSet<string> i_Ring)
        {
            yield return i_Node;
            foreach (var node in i_Node.Children.Where(i_X => !i_X.AccessKeys.Any() || i_X.AccessKeys.Any(i_Ring.Contains)).SelectMany(i_X => Below(i_X, i_Ring)))
            {
                yield return node;
            }
        }

        // A node below a node carrying the key is reached from there.
        private static bool IsOpenTo(Node i_Node, HashSet<string> i_Ring) =>
            i_Node.AccessKeys.Any(i_Ring.Contains) || (i_Node._ParentNode != null && IsOpenTo(i_Node._ParentNode, i_Ring));

        private ProductRemote Build(Node i_Root, Func<Node, bool> i_IsOpen) => ProductRemote.FromTree(i_Root, i_Root.SelfAndDescendants(), i_IsOpen);

        /// <summary>
        /// A node is open when it and every node above it is unlocked or unlocked by the ring.
        /// </summary>
        private static bool IsOpen(Node i_Node, HashSet<string> i_Ring) =>
            (!i_Node.AccessKeys.Any() || i_Node.AccessKeys.Any(i_Ring.Contains)) && (i_Node._ParentNode == null || IsOpen(i_Node._ParentNode, i_Ring));

        private static HashSet<string> Ciphers(IEnumerable<string> i_StoredKeys) =>
            new HashSet<string>(i_StoredKeys.Where(i_X => i_X.IsNotNullOrEmpty()).Select(i_X => Encryption.Encrypt(AccessKey.Plain(i_X))));

        private static string Resolve(string i_Server, string i_Location)
        {
            if (i_Location.IsNullOrEmpty() || i_Location.IsUrl() || Path.IsPathRooted(i_Location))
            {
                return i_Location;
            }

            return i_Server.IsUrl() ? i_Server.TrimEnd('/') + "/" + i_Location.TrimStart('/') : Path.Combine(i_Server, i_Location);
        }
    }
}
