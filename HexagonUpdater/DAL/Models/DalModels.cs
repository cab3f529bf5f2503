using System;
using System.Collections.Generic;

namespace HexagonUpdater.DAL.Models
{
    /// <summary>
    /// A download the server refused or that broke off.
    /// </summary>
    public class WebClientDownloadException : Exception
    {
        public WebClientDownloadException(string i_Message, Exception i_Inner) : base(i_Message, i_Inner)
        {
        }
    }

    /// <summary>
    /// Catalog-wide values (collection "GlobalProperties"): named properties and the time the
    /// catalog was published.
    /// </summary>
    public class GlobalProperties
    {
        public DateTime? Timestamp { get; set; }
        public Dictionary<string, string> Properties { get; set; } = new Dictionary<string, string>();
    }
}
