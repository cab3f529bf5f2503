// Stand-in for Microsoft.QueryStringDotNET (package QueryString.NET, not served here): reads a
// toast's launch arguments such as "action=update&appPackage=...".
using System;
using System.Collections.Generic;

namespace Microsoft.QueryStringDotNET
{
    public class QueryString
    {
        private readonly Dictionary<string, string> _parameters = new Dictionary<string, string>();

        /// <summary>
        /// Splits "name=value" pairs at '&amp;'; names and values are unescaped. A name without '='
        /// gets an empty value, and the first of repeated names wins.
        /// </summary>
        public static QueryString Parse(string i_QueryString)
        {
            var zQueryString = new QueryString();
            if (string.IsNullOrEmpty(i_QueryString))
            {
                return zQueryString;
            }

            foreach (var zPair in i_QueryString.Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var zSplit = zPair.IndexOf('=');
                var zName = Uri.UnescapeDataString(zSplit < 0 ? zPair : zPair.Substring(0, zSplit));
                var zValue = zSplit < 0 ? string.Empty : Uri.UnescapeDataString(zPair.Substring(zSplit + 1));
                if (!zQueryString._parameters.ContainsKey(zName))
                {
                    zQueryString._parameters.Add(zName, zValue);
                }
            }

            return zQueryString;
        }

        /// <summary>
        /// The value of the named parameter, or null when it is absent.
        /// </summary>
        public string this[string i_Name] => _parameters.TryGetValue(i_Name, out var zValue) ? zValue : null;
    }
}
