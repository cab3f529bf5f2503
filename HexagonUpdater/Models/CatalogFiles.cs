using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Serialization;
using HexagonUpdater.Models.Interfaces;

namespace HexagonUpdater.Models
{
    /// <summary>
    /// Root of the groups file (Groups_v3.xml): &lt;ProductGroups&gt;&lt;Group Key="" Label=""/&gt;…
    /// </summary>
    public class ProductGroups
    {
        [XmlElement("Group")]
        public List<ProductGroup> Group { get; set; } = new List<ProductGroup>();
    }

    public class ProductGroup
    {
        [XmlAttribute]
        public string Key { get; set; }

        [XmlAttribute]
        public string Label { get; set; }

        [XmlIgnore]
        public int SortIndex { get; set; }
    }

    /// <summary>
    /// The products a catalog offers to the current key ring.
    /// </summary>
    public class AppPackageCatalog
    {
        public IEnumerable<ProductRemote> Apps { get; set; } = new List<ProductRemote>();
    }

    public class Article
    {
        public string Title { get; set; }
        public string Description { get; set; }
        public string Image { get; set; }
        public string Link { get; set; }
        public string Tag { get; set; }
    }

    /// <summary>
    /// Root of the feeds file (Feeds_v3.json).
    /// </summary>
    public class FeedRoot
    {
        public List<Feed> Feeds { get; set; } = new List<Feed>();
    }

    public class Feed
    {
        public string Url { get; set; }
        public FeedDefinition Definition { get; set; }
    }

    /// <summary>
    /// XPaths: Body selects the article nodes, the others are relative to one article.
    /// </summary>
    public class FeedDefinition
    {
        public string Body { get; set; }
        public string Title { get; set; }
        public string Description { get; set; }
        public string Image { get; set; }
        public string Link { get; set; }
        public string Tag { get; set; }
    }

    /// <summary>
    /// Live-connection settings (SignalR.json): the hub and the hub method that carries messages.
    /// </summary>
    public class SignalRConfiguration
    {
        public string HubUrl { get; set; }
        public string MessageMethod { get; set; }
    }

    /// <summary>
    /// Proxy settings; an empty Server means the system's default proxy.
    /// </summary>
    public class WebConfiguration
    {
        public string Server { get; set; }
        public int Port { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }

        /// <summary>
        /// Addresses that bypass the proxy, separated by ';'.
        /// </summary>
        public string BypassList { get; set; }

        internal IWebProxy CreateProxy()
        {
            if (Server.IsNullOrEmpty())
            {
                return WebRequest.DefaultWebProxy;
            }

            var proxy = new WebProxy(Port > 0 ? $"{Server}:{Port}" : Server, true,
                                     (BypassList ?? string.Empty).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).Select(i_X => i_X.Trim()).ToArray());
            if (Username.IsNotNullOrEmpty())
            {
                proxy.Credentials = new NetworkCredential(Username, Password);
            }

            return proxy;
        }
    }

    public class DefaultRemoteServer
    {
        public string Server { get; set; }
    }

    /// <summary>
    /// A file beside the catalog: Server/File + Query for a server, Server\File for a folder; it
    /// is copied to LocalLocation.
    /// </summary>
    public class DefaultRemoteFile
    {
        public DefaultRemoteServer Server { get; set; }
        public string File { get; set; }
        public string LocalLocation { get; set; }
        public string Query { get; set; }

        internal string Source => Server.Server.IsUrl()
            ? Server.Server.TrimEnd('/') + "/" + File + Query
            : Path.Combine(Server.Server, File);
    }

    /// <summary>
    /// Written to the offline folder so offline clients find the catalog file there.
    /// </summary>
    public class DefaultCatalogSettings : ICatalogSettings
    {
        public string Server { get; set; }
        public string File { get; set; }
    }

    /// <summary>
    /// The update ring; stored as its ring number.
    /// </summary>
    public class UpdateFrequency
    {
        public static UpdateFrequency StableFrequency { get; } = new UpdateFrequency(0, "Stable");
        public static UpdateFrequency PreviewFrequency { get; } = new UpdateFrequency(1, "Preview");
        public static IEnumerable<UpdateFrequency> All { get; } = new[] { StableFrequency, PreviewFrequency };

        private UpdateFrequency(int i_Ring, string i_Name)
        {
            Ring = i_Ring;
            Name = i_Name;
        }

        public int Ring { get; }
        public string Name { get; }

        /// <summary>
        /// An unknown ring number falls back to the stable ring.
        /// </summary>
        public static UpdateFrequency FromInt(int i_Ring) => All.FirstOrDefault(i_X => i_X.Ring == i_Ring) ?? StableFrequency;
    }
}
