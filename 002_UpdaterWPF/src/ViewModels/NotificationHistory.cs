/*
 * Records a notification entry keyed by package identity and remote version, stamped when it is
 * created.
 */
using System;
using HexagonUpdater.Models;

namespace Updater.WPF.ViewModels
{
    public class NotificationHistory
    {
        public int Id { get; set; }

        public string Identity { get; private set; }

        public DateTime Timestamp { get; private set; }

        /// <summary>
        /// For identity "App" and remote version "2.0", Identity becomes "App_2.0"; Timestamp is
        /// local time.
        /// </summary>
        public static NotificationHistory Create(AppPackage i_AppPackage) => new NotificationHistory()
        {
            Identity = i_AppPackage.Identity + "_" + i_AppPackage.DownloadInfo.RemoteVersion,
            Timestamp = DateTime.Now,
        };
    }
}
