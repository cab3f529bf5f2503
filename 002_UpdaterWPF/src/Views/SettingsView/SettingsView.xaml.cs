using System.Windows;
using System.Windows.Controls;
using Cannoli.UniversalSettings;
using Updater.WPF.Services;
using Forms = System.Windows.Forms;

namespace Updater.WPF.Views.SettingsView
{
    /// <summary>
    ///   Interaction logic for SettingsView: the folder pickers and the proxy's Apply, over the
    ///   GlobalSettings of the main view.
    /// </summary>
    public partial class SettingsView : UserControl
    {
        public SettingsView()
        {
            InitializeComponent();
        }

        private void OnLoaded( object i_Sender, RoutedEventArgs i_E )
        {
            ProxyPassword.Password = GlobalSettings.ProxyConfiguration?.Password ?? string.Empty;
        }

        private static GlobalSettings GlobalSettings => Cannoli.v5_0.IoC.Current.Container.GetInstance<GlobalSettings>();

        private static string BrowseFolder( string i_Description, string i_Folder )
        {
            using ( var dialog = new Forms.FolderBrowserDialog { Description = i_Description, SelectedPath = i_Folder } )
            {
                return dialog.ShowDialog() == Forms.DialogResult.OK ? dialog.SelectedPath : null;
            }
        }

        private void OnBrowseFolderCommand( object i_Sender, RoutedEventArgs i_E )
        {
            var folder = BrowseFolder( Properties.Resources.SettingsView_OnBrowseFolderCommand_Select_download_cache_location_folder, GlobalSettings.DownloadCacheLocation );

            if ( folder != null ) { GlobalSettings.DownloadCacheLocation = folder; }
        }

        private void OnBrowseUpdateCatalogFolderCommand( object i_Sender, RoutedEventArgs i_E )
        {
            var folder = BrowseFolder( Properties.Resources.SettingsViewModel_OnBrowseUpdateCatalogFolderCommand_Select_Offline_Update_Catalog_location, GlobalSettings.OfflineCatalogFolder );

            if ( folder != null ) { GlobalSettings.OfflineCatalogFolder = folder; }
        }

        /// <summary>
        ///   The proxy is read back under this lower-case key by UpdateServiceViewModel.
        /// </summary>
        private void OnApplyProxy( object i_Sender, RoutedEventArgs i_E )
        {
            GlobalSettings.ProxyConfiguration.Password = ProxyPassword.Password;

            Settings.Set( "webconfiguration", GlobalSettings.ProxyConfiguration );
            Settings.Save();
        }
    }
}
