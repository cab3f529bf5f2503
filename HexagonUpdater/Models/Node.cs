using System;
using System.Collections.Generic;
using System.Linq;
using LiteDB;
using DownloadInfo = Models.DownloadInfo;

namespace HexagonUpdater.Models
{
    /// <summary>
    /// A node of the catalog tree (collection "Node"). A root node is a product; a node with
    /// downloads is a package whose identity is the path of names from the root ("Product/Config").
    /// A node with access keys, and all below it, is open only to a ring holding one of them.
    /// </summary>
    public class Node
    {
        [BsonId]
        public Guid Id { get; set; }

        /// <summary>
        /// Guid.Empty for a root node.
        /// </summary>
        public Guid ParentGuid { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// Keys that open this node, each as Encryption.Encrypt gives it; empty for an open node.
        /// </summary>
        public List<string> AccessKeys { get; set; } = new List<string>();

        public NodeMetaData MetaData { get; set; } = new NodeMetaData();

        [BsonIgnore]
        public Node _ParentNode { get; internal set; }

        [BsonIgnore]
        internal List<Node> Children { get; } = new List<Node>();

        [BsonIgnore]
        public bool HasAvailableDownloads => MetaData?.DownloadInfos?.Any() == true;

        /// <summary>
        /// The newest baseline build of this node, or its newest build when it has no baseline.
        /// </summary>
        [BsonIgnore]
        public DownloadInfo AccessibleBaseline
        {
            get
            {
                var downloads = (MetaData?.DownloadInfos ?? new List<DownloadInfo>()).OrderByDescending(i_X => i_X.Version).ToList();

                return downloads.FirstOrDefault(i_X => i_X.IsaBaseLine) ?? downloads.FirstOrDefault();
            }
        }

        [BsonIgnore]
        internal string Identity => _ParentNode == null ? Name : _ParentNode.Identity + "/" + Name;

        /// <summary>
        /// This node and every node below it, parents before their children.
        /// </summary>
        internal IEnumerable<Node> SelfAndDescendants()
        {
            yield return this;
            foreach (var node in Children.SelectMany(i_X => i_X.SelfAndDescendants()))
            {
                yield return node;
            }
        }

        internal Node Root => _ParentNode?.Root ?? this;
    }

    /// <summary>
    /// What a node carries: product links (root), package description and its builds.
    /// </summary>
    public class NodeMetaData
    {
        public string DisplayName { get; set; }
        public string GroupTag { get; set; }
        public string ForumUrl { get; set; }
        public string IdeaCenterUrl { get; set; }
        public string LearnMoreUrl { get; set; }

        /// <summary>
        /// Folder the package installs to; may hold %variables% and '\' separators.
        /// </summary>
        public string InstallPath { get; set; }

        /// <summary>
        /// File below InstallPath whose file version is the installed version.
        /// </summary>
        public string IdentifyingFile { get; set; }

        public string Icon { get; set; }
        public string ReleaseNotes { get; set; }
        public List<DownloadInfo> DownloadInfos { get; set; } = new List<DownloadInfo>();
    }
}
