using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Updater.WPF.Utilities
{
    /// <summary>
    /// Anonymous id of this user on this machine: a hash of the machine and user names, the same
    /// on every run, naming neither.
    /// </summary>
    public static class AnalyticsThumbPrint
    {
        private static readonly Lazy<string> ThumbPrint = new Lazy<string>(() =>
        {
            using (var sha = SHA256.Create())
            {
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName + "\\" + Environment.UserName));

                return string.Concat(hash.Select(i_B => i_B.ToString("x2")));
            }
        });

        public static string Value()
        {
            return ThumbPrint.Value;
        }
    }
}
