/*
 * Models for a lazily built tree of access keys and the catalog nodes each key reaches. A
 * KeyDisplay or KeyChild keeps its whole child list in Cache and shows only a placeholder entry, a
 * KeyChild whose Node is null, in KeyNodes or KeyChildrenNodes. Setting IsExpanded to true swaps
 * the placeholder for one entry per cached item; items that have children get their own Cache plus
 * a new placeholder, so each level is built only when it is first expanded.
 */
using System.Collections.Generic;
using System.Linq;
using HexagonUpdater.DAL.Helpers;
using HexagonUpdater.Models;

namespace Updater.WPF.Views.KeysView.Models
{
    public class KeyDisplay
    {
        private bool _isExpanded;
        public string Key { get; set; }
        public string Name
        {
            get
            {
                // Masks only when Decrypt gives a non-empty result and the key is over five
                // characters; a 12-character key shows "XXXXX" and its last 7 characters. Other
                // keys appear in quotes.
                if (Encryption.Decrypt(Key).IsNotNullOrEmpty() && Key.Length > 5)
                {
                    return "XXXXX" + Key.Substring(5);
                }

                return "\"" + Key + "\"";
            }
        }

        /// <summary>
        /// Full first-level child list, copied into KeyNodes on first expansion.
        /// </summary>
        public List<KeyChild> Cache { get; set; }
        public bool IsExpanded 
        {
            get => _isExpanded;
            set
            {
                _isExpanded = value;
                // Matches only the unexpanded placeholder; once filled, the list no longer
                // matches, so later expansions do not rebuild it.
                if (_isExpanded && KeyNodes.Count == 1 && KeyNodes.First().Node == null)
                {
                    KeyNodes.Clear();

                    // With an empty cache the placeholder comes back, and its Name reads the "no
                    // products" resource.
                    if (Cache.Any())
                    {
                        foreach (var item in Cache)
                        {
                            // The cached item's children become the new entry's Cache, with a
                            // placeholder so it can expand in turn.
                            if (item.KeyChildrenNodes.Any())
                            {
                                KeyNodes.Add(new KeyChild
                                {
                                    Node = item.Node,
                                    Cache = item.KeyChildrenNodes,
                                    KeyChildrenNodes = new List<KeyChild> {new KeyChild()}
                                });
                            }
                            else
                            {
                                KeyNodes.Add(new KeyChild
                                {
                                    Node = item.Node
                                });
                            }
                        }
                    }
                    else
                    {
                        KeyNodes.Add(new KeyChild());
                    }
                }
            }
        }
        
        public List<KeyChild> KeyNodes { get; set; } = new List<KeyChild>();

    }

    public class KeyChild
    {
        public enum NodeTypes
        {
            Product,
            Folder,
            Update
        };
        private bool _isExpanded;

        public Node Node { get; set; } 
        
        /// <summary>
        /// A null Node counts as Folder; a root node or one with available downloads is Product;
        /// every other node is Folder.
        /// </summary>
        public NodeTypes NodeType
        {
            get
            {
                if (Node == null)
                {
                    return NodeTypes.Folder;
                }

                if (Node._ParentNode == null || Node.HasAvailableDownloads)
                {
                    return NodeTypes.Product;
                }

                return NodeTypes.Folder;
            }
        }
        /// <summary>
        /// Placeholders show a resource text; nodes with downloads show their accessible baseline's
        /// display name, others their own Name.
        /// </summary>
        public string Name
        {
            get
            {
                if (Node == null)
                {
                    return Properties.Resources.Settings_KeyView_No_products_identified;
                }

                if (Node.HasAvailableDownloads == false)
                {
                    return Node.Name;
                }

                return Node.AccessibleBaseline.DisplayName;
            }
        }
        
        public ProductRemote Product => ProductRemote.ProductRemoteFromNode(Node);
        public List<KeyChild> Cache { get; set; }

        public bool IsExpanded 
        {
            get => _isExpanded;
            set
            {
                _isExpanded = value;
                // Same placeholder test as KeyDisplay, but with no empty-cache branch: an empty
                // Cache leaves the list empty.
                if (_isExpanded && KeyChildrenNodes.Count == 1 && KeyChildrenNodes.First().Node == null)
                {
                    KeyChildrenNodes.Clear();

                    foreach (var item in Cache)
                    {
                        if (item.KeyChildrenNodes.Any())
                        {
                            KeyChildrenNodes.Add(new KeyChild
                            {
                                Node = item.Node,
                                Cache = item.KeyChildrenNodes,
                                KeyChildrenNodes = new List<KeyChild> {new KeyChild()}
                            });
                        }
                        else
                        {
                            KeyChildrenNodes.Add(new KeyChild
                            {
                                Node = item.Node
                            });
                        }
                    }
                }
            }
        }
        
        public List<KeyChild> KeyChildrenNodes { get; set; } = new List<KeyChild>();

    }
}
