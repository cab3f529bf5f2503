using System;
using System.Collections.Generic;
using System.Linq;

namespace HexagonUpdater.Models
{
    /// <summary>
    /// A product of the catalog (a root node) with the packages below it.
    /// </summary>
    public class ProductRemote : ObservableModel
    {
        private List<AppPackage> _packages = new List<AppPackage>();
        private bool _isFiltered;
        private bool _areOtherVersionsActive;

        public string Name { get; set; }
        public string GroupTag { get; set; }
        public string ForumUrl { get; set; }
        public string IdeaCenterUrl { get; set; }
        public string LearnMoreUrl { get; set; }
        public ProductGroup Group { get; set; }

        public IEnumerable<AppPackage> Packages => _packages;

        /// <summary>
        /// Installed packages, and those being worked on (IsActive).
        /// </summary>
        public IEnumerable<AppPackage> InstalledPackages => _packages.Where(i_X => i_X.IsInstalled || i_X.IsActive);

        /// <summary>
        /// Packages with something else to offer than what is installed.
        /// </summary>
        public IEnumerable<AppPackage> OtherVersionPackages => _packages.Where(i_X => !i_X.IsInstalled || i_X.OtherDownloads.Any());

        public bool IsFiltered
        {
            get => _isFiltered;
            set
            {
                _isFiltered = value;
                RaisePropertyChanged();
            }
        }

        public bool AreOtherVersionsActive
        {
            get => _areOtherVersionsActive;
            set
            {
                _areOtherVersionsActive = value;
                RaisePropertyChanged();
            }
        }

        public void RaisePackageCollectionsPropertyChangedEvent()
        {
            RaisePropertyChanged(nameof(Packages));
            RaisePropertyChanged(nameof(InstalledPackages));
            RaisePropertyChanged(nameof(OtherVersionPackages));
        }

        /// <summary>
        /// The product that holds i_Package, or failing that a package of the same identity.
        /// </summary>
        public static ProductRemote FindProductRemote(IEnumerable<ProductRemote> i_Products, AppPackage i_Package)
        {
            var products = i_Products.ToList();

            return products.FirstOrDefault(i_X => i_X.Packages.Contains(i_Package))
                   ?? products.FirstOrDefault(i_X => i_X.Packages.Any(i_P => string.Equals(i_P.Identity, i_Package.Identity, StringComparison.OrdinalIgnoreCase)));
        }

        /// <summary>
        /// The product a catalog node belongs to, with the packages at and below that node.
        /// </summary>
        public static ProductRemote ProductRemoteFromNode(Node i_Node)
        {
            return i_Node == null ? null : FromTree(i_Node.Root, i_Node.SelfAndDescendants(), i_X => true);
        }

        /// <summary>
        /// Builds the product of i_Root from the package nodes among i_Scope. Nodes of one identity
        /// make one package of their open builds; a package with no open node is left out, and so
        /// is a product without packages.
        /// </summary>
        internal static ProductRemote FromTree(Node i_Root, IEnumerable<Node> i_Scope, Func<Node, bool> i_IsOpen)
        {
            var packages = new List<AppPackage>();
            foreach (var nodes in i_Scope.Where(i_X => i_X.HasAvailableDownloads).GroupBy(i_X => i_X.Identity, StringComparer.OrdinalIgnoreCase))
            {
                var open = nodes.Where(i_IsOpen).ToList();
                if (!open.Any())
                {
                    continue;
                }

                var lockedNewest = nodes.Where(i_X => !i_IsOpen(i_X)).SelectMany(i_X => i_X.MetaData.DownloadInfos).Max(i_X => i_X.Version);
                packages.Add(new AppPackage(nodes.Key, open.First().MetaData, open.SelectMany(i_X => i_X.MetaData.DownloadInfos), lockedNewest));
            }

            if (!packages.Any())
            {
                return null;
            }

            return new ProductRemote
            {
                Name = i_Root.Name,
                GroupTag = i_Root.MetaData.GroupTag,
                ForumUrl = i_Root.MetaData.ForumUrl,
                IdeaCenterUrl = i_Root.MetaData.IdeaCenterUrl,
                LearnMoreUrl = i_Root.MetaData.LearnMoreUrl,
                _packages = packages
            };
        }
    }
}
