using HexagonUpdater.Models;

using NLog;

using Cannoli.UniversalSettings;

using Updater.WPF.Utilities;
using System;
using System.Linq;
using HexagonUpdater.DAL;
using HexagonUpdater.Models.Interfaces;

namespace Updater.WPF.Services
{
    public class UninstallService
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        private readonly UpdateServiceViewModel _updateService;

        public UninstallService(UpdateServiceViewModel i_UpdateService) { _updateService = i_UpdateService; }
        
        /// <summary>
        /// Tries to locate an Uninstall command from multiple sources.
        /// </summary>
        /// <param name="i_Package"></param>
        /// <returns>Returns null if the command could not be resolved, and an empty string if no command is stored.</returns>
        public string GetUninstallCommand(AppPackage i_Package)
        {
            try
            {
                // No node when the parent entry has left the catalog; Settings is asked then.
                var node = _updateService.UpdaterDal.CatalogManager.UpdateManger.FindByGuid(i_Package.DownloadInfo.ParentGuid).FirstOrDefault();
                var info = node?.MetaData.DownloadInfos.FirstOrDefault(i_X => i_X.Version == i_Package.InstalledVersion);
                // Prefers the catalog's command for the installed version; otherwise uses the one
                // saved after an earlier install, or empty when none was saved.
                return info != null ? info.LocalUninstallCommand : Settings.Get("UninstallCommands", i_Package.ToSettingsKey(i_Package.InstalledVersion), string.Empty);
            }
            catch(Exception i_Exception) { Logger.Error(i_Exception, $"Could not resolve uninstall command for ({i_Package})"); }
            return null;
        }
       
        public void RemoveUninstallCommand(AppPackage i_Package)
        {
            // Keyed by the installed version, matching how GetUninstallCommand looks it up.
            Settings.Remove("UninstallCommands", i_Package.ToSettingsKey(i_Package.InstalledVersion));
            Settings.Save();
        }
    }
}
