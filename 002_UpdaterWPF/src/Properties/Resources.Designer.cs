namespace Updater.WPF.Properties {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    public class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resources() {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if ((resourceMan == null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Updater.WPF.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        public static string AssociatedUpdatesWindow_Cancel_Button {
            get {
                return ResourceManager.GetString("AssociatedUpdatesWindow_Cancel_Button", resourceCulture);
            }
        }
        
        public static string AssociatedUpdatesWindow_Installed {
            get {
                return ResourceManager.GetString("AssociatedUpdatesWindow_Installed", resourceCulture);
            }
        }
        
        public static string AssociatedUpdatesWindow_Recommended {
            get {
                return ResourceManager.GetString("AssociatedUpdatesWindow_Recommended", resourceCulture);
            }
        }
        
        public static string AssociatedUpdatesWindow_Required {
            get {
                return ResourceManager.GetString("AssociatedUpdatesWindow_Required", resourceCulture);
            }
        }
        
        public static string AssociatedUpdatesWindow_Title {
            get {
                return ResourceManager.GetString("AssociatedUpdatesWindow_Title", resourceCulture);
            }
        }
        
        public static string AssociatedUpdatesWindow_Update_Button {
            get {
                return ResourceManager.GetString("AssociatedUpdatesWindow_Update_Button", resourceCulture);
            }
        }
        
        public static string Community_ProductionSupport_Title {
            get {
                return ResourceManager.GetString("Community_ProductionSupport_Title", resourceCulture);
            }
        }
        
        public static string CommunityPage_ForumLabel {
            get {
                return ResourceManager.GetString("CommunityPage_ForumLabel", resourceCulture);
            }
        }
        
        public static string CommunityPage_ForumText {
            get {
                return ResourceManager.GetString("CommunityPage_ForumText", resourceCulture);
            }
        }
        
        public static string CommunityPage_GarrolormiButton {
            get {
                return ResourceManager.GetString("CommunityPage_GarrolormiButton", resourceCulture);
            }
        }
        
        public static string CommunityPage_GarrolormiLabel {
            get {
                return ResourceManager.GetString("CommunityPage_GarrolormiLabel", resourceCulture);
            }
        }
        
        public static string CommunityPage_GarrolormiText {
            get {
                return ResourceManager.GetString("CommunityPage_GarrolormiText", resourceCulture);
            }
        }
        
        public static string CommunityPage_LanreFenLive_Button {
            get {
                return ResourceManager.GetString("CommunityPage_LanreFenLive_Button", resourceCulture);
            }
        }
        
        public static string CommunityPage_LanreFenLive_Label {
            get {
                return ResourceManager.GetString("CommunityPage_LanreFenLive_Label", resourceCulture);
            }
        }
        
        public static string CommunityPage_LanreFenLive_Text {
            get {
                return ResourceManager.GetString("CommunityPage_LanreFenLive_Text", resourceCulture);
            }
        }
        
        public static string CommunityPage_IdeaCenterLabel {
            get {
                return ResourceManager.GetString("CommunityPage_IdeaCenterLabel", resourceCulture);
            }
        }
        
        public static string CommunityPage_IdeaCenterText {
            get {
                return ResourceManager.GetString("CommunityPage_IdeaCenterText", resourceCulture);
            }
        }
        
        public static string CommunityPage_ProductionSupport_Button {
            get {
                return ResourceManager.GetString("CommunityPage_ProductionSupport_Button", resourceCulture);
            }
        }
        
        public static string CommunityPage_StoreButton {
            get {
                return ResourceManager.GetString("CommunityPage_StoreButton", resourceCulture);
            }
        }
        
        public static string CommunityPage_StoreLabel {
            get {
                return ResourceManager.GetString("CommunityPage_StoreLabel", resourceCulture);
            }
        }
        
        public static string CommunityPage_StoreText {
            get {
                return ResourceManager.GetString("CommunityPage_StoreText", resourceCulture);
            }
        }
        
        public static string CommunityPage_SupportButton {
            get {
                return ResourceManager.GetString("CommunityPage_SupportButton", resourceCulture);
            }
        }
        
        public static string CommunityPage_SupportLabel {
            get {
                return ResourceManager.GetString("CommunityPage_SupportLabel", resourceCulture);
            }
        }
        
        public static string CommunityPage_SupportText {
            get {
                return ResourceManager.GetString("CommunityPage_SupportText", resourceCulture);
            }
        }
        
        public static string GroupService_UpdateOfflineCatalog_WriteError {
            get {
                return ResourceManager.GetString("GroupService_UpdateOfflineCatalog_WriteError", resourceCulture);
            }
        }
        
        public static string InstallService_InstallPackage_Refresh_and_try_again {
            get {
                return ResourceManager.GetString("InstallService_InstallPackage_Refresh_and_try_again", resourceCulture);
            }
        }
        
        public static string MainView_AllAppsLabel {
            get {
                return ResourceManager.GetString("MainView_AllAppsLabel", resourceCulture);
            }
        }
        
        public static string MainView_Button_AlternateVersions_Label {
            get {
                return ResourceManager.GetString("MainView_Button_AlternateVersions_Label", resourceCulture);
            }
        }
        
        public static string MainView_CommunityHeader {
            get {
                return ResourceManager.GetString("MainView_CommunityHeader", resourceCulture);
            }
        }
        
        public static string MainView_CommunityLabel {
            get {
                return ResourceManager.GetString("MainView_CommunityLabel", resourceCulture);
            }
        }
        
        public static string MainView_ConnectionErrorMessage {
            get {
                return ResourceManager.GetString("MainView_ConnectionErrorMessage", resourceCulture);
            }
        }
        
        public static string MainView_DownloadingUpdateMessage {
            get {
                return ResourceManager.GetString("MainView_DownloadingUpdateMessage", resourceCulture);
            }
        }
        
        public static string MainView_InstalledViewLabel {
            get {
                return ResourceManager.GetString("MainView_InstalledViewLabel", resourceCulture);
            }
        }
        
        public static string MainView_NewsLabel {
            get {
                return ResourceManager.GetString("MainView_NewsLabel", resourceCulture);
            }
        }
        
        public static string MainView_OfflineFixMessage {
            get {
                return ResourceManager.GetString("MainView_OfflineFixMessage", resourceCulture);
            }
        }
        
        public static string MainView_OfflineMessage {
            get {
                return ResourceManager.GetString("MainView_OfflineMessage", resourceCulture);
            }
        }
        
        public static string MainView_OnlineMessage {
            get {
                return ResourceManager.GetString("MainView_OnlineMessage", resourceCulture);
            }
        }
        
        public static string MainView_ProductsLabel {
            get {
                return ResourceManager.GetString("MainView_ProductsLabel", resourceCulture);
            }
        }
        
        public static string MainView_SettingsHeader {
            get {
                return ResourceManager.GetString("MainView_SettingsHeader", resourceCulture);
            }
        }
        
        public static string MainView_UpdateAll_Button {
            get {
                return ResourceManager.GetString("MainView_UpdateAll_Button", resourceCulture);
            }
        }
        
        public static string MainView_UpdateAvailableHeader {
            get {
                return ResourceManager.GetString("MainView_UpdateAvailableHeader", resourceCulture);
            }
        }
        
        public static string MainView_UpdateAvailableMessage {
            get {
                return ResourceManager.GetString("MainView_UpdateAvailableMessage", resourceCulture);
            }
        }
        
        public static string MainView_UpdatesAvailableLabel {
            get {
                return ResourceManager.GetString("MainView_UpdatesAvailableLabel", resourceCulture);
            }
        }
        
        public static string MainViewModel_OnDownloadUpdateCommand_Update_no_longer_available {
            get {
                return ResourceManager.GetString("MainViewModel_OnDownloadUpdateCommand_Update_no_longer_available", resourceCulture);
            }
        }
        
        public static string MainViewModel_OnShowOtherVersionsCommand_SelectedVersionIsOlderThanInstalled {
            get {
                return ResourceManager.GetString("MainViewModel_OnShowOtherVersionsCommand_SelectedVersionIsOlderThanInstalled" +
                        "", resourceCulture);
            }
        }
        
        public static string MainViewModel_OnShowOtherVersionsCommand_Uninstall_newer_version {
            get {
                return ResourceManager.GetString("MainViewModel_OnShowOtherVersionsCommand_Uninstall_newer_version", resourceCulture);
            }
        }
        
        public static string MainViewModel_OnUninstallPackageCommand_Are_you_sure_you_want_to_uninstall {
            get {
                return ResourceManager.GetString("MainViewModel_OnUninstallPackageCommand_Are_you_sure_you_want_to_uninstall", resourceCulture);
            }
        }
        
        public static string MainWindow_UpdateNow_Button {
            get {
                return ResourceManager.GetString("MainWindow_UpdateNow_Button", resourceCulture);
            }
        }
        
        public static string Options_KeyView_AccessKey_Available {
            get {
                return ResourceManager.GetString("Options_KeyView_AccessKey_Available", resourceCulture);
            }
        }
        
        public static string Options_KeyView_AccessKey_Header {
            get {
                return ResourceManager.GetString("Options_KeyView_AccessKey_Header", resourceCulture);
            }
        }
        
        public static string Options_KeyView_Add {
            get {
                return ResourceManager.GetString("Options_KeyView_Add", resourceCulture);
            }
        }
        
        public static string OtherVersions_DoneButton {
            get {
                return ResourceManager.GetString("OtherVersions_DoneButton", resourceCulture);
            }
        }
        
        public static string OtherVersions_InstallButton {
            get {
                return ResourceManager.GetString("OtherVersions_InstallButton", resourceCulture);
            }
        }
        
        public static string OtherVersions_InstalledVersionsLabel {
            get {
                return ResourceManager.GetString("OtherVersions_InstalledVersionsLabel", resourceCulture);
            }
        }
        
        public static string OtherVersions_OtherVersionsButton {
            get {
                return ResourceManager.GetString("OtherVersions_OtherVersionsButton", resourceCulture);
            }
        }
        
        public static string OtherVersionsWindow_WhatsNew_Hyperlink {
            get {
                return ResourceManager.GetString("OtherVersionsWindow_WhatsNew_Hyperlink", resourceCulture);
            }
        }
        
        public static string ProductAvailability_TextBlock_Text {
            get {
                return ResourceManager.GetString("ProductAvailability_TextBlock_Text", resourceCulture);
            }
        }
        
        public static string Settings_KeysView_KeyExists_Message {
            get {
                return ResourceManager.GetString("Settings_KeysView_KeyExists_Message", resourceCulture);
            }
        }
        
        public static string Settings_KeysView_OnAddKey_Caption {
            get {
                return ResourceManager.GetString("Settings_KeysView_OnAddKey_Caption", resourceCulture);
            }
        }
        
        public static string Settings_KeysView_OnAddKey_Message {
            get {
                return ResourceManager.GetString("Settings_KeysView_OnAddKey_Message", resourceCulture);
            }
        }
        
        public static string Settings_KeyView_No_products_identified {
            get {
                return ResourceManager.GetString("Settings_KeyView_No_products_identified", resourceCulture);
            }
        }
        
        public static string SettingsView_AllowUpdatesInstallsLabel {
            get {
                return ResourceManager.GetString("SettingsView_AllowUpdatesInstallsLabel", resourceCulture);
            }
        }
        
        public static string SettingsView_ClearKesy_Button {
            get {
                return ResourceManager.GetString("SettingsView_ClearKesy_Button", resourceCulture);
            }
        }
        
        public static string SettingsView_ComboboxLabel_LoggingLevel {
            get {
                return ResourceManager.GetString("SettingsView_ComboboxLabel_LoggingLevel", resourceCulture);
            }
        }
        
        public static string SettingsView_DarkLabel {
            get {
                return ResourceManager.GetString("SettingsView_DarkLabel", resourceCulture);
            }
        }
        
        public static string SettingsView_DownloadCacheLocation_Textbox_Title {
            get {
                return ResourceManager.GetString("SettingsView_DownloadCacheLocation_Textbox_Title", resourceCulture);
            }
        }
        
        public static string SettingsView_Expander_Advanced {
            get {
                return ResourceManager.GetString("SettingsView_Expander_Advanced", resourceCulture);
            }
        }
        
        public static string SettingsView_GeneralHeader {
            get {
                return ResourceManager.GetString("SettingsView_GeneralHeader", resourceCulture);
            }
        }
        
        public static string SettingsView_LanguageHeader {
            get {
                return ResourceManager.GetString("SettingsView_LanguageHeader", resourceCulture);
            }
        }
        
        public static string SettingsView_LightLabel {
            get {
                return ResourceManager.GetString("SettingsView_LightLabel", resourceCulture);
            }
        }
        
        public static string SettingsView_LoadKeys_Button {
            get {
                return ResourceManager.GetString("SettingsView_LoadKeys_Button", resourceCulture);
            }
        }
        
        public static string SettingsView_MinimizeToTrayLabel {
            get {
                return ResourceManager.GetString("SettingsView_MinimizeToTrayLabel", resourceCulture);
            }
        }
        
        public static string SettingsView_OnBrowseFolderCommand_Select_download_cache_location_folder {
            get {
                return ResourceManager.GetString("SettingsView_OnBrowseFolderCommand_Select_download_cache_location_folder", resourceCulture);
            }
        }
        
        public static string SettingsView_ProxyHeader {
            get {
                return ResourceManager.GetString("SettingsView_ProxyHeader", resourceCulture);
            }
        }
        
        public static string SettingsView_ProxySettings_ApplyButton {
            get {
                return ResourceManager.GetString("SettingsView_ProxySettings_ApplyButton", resourceCulture);
            }
        }
        
        public static string SettingsView_ProxySettings_BypassLabel {
            get {
                return ResourceManager.GetString("SettingsView_ProxySettings_BypassLabel", resourceCulture);
            }
        }
        
        public static string SettingsView_ProxySettings_PasswordHeader {
            get {
                return ResourceManager.GetString("SettingsView_ProxySettings_PasswordHeader", resourceCulture);
            }
        }
        
        public static string SettingsView_ProxySettings_PortHeader {
            get {
                return ResourceManager.GetString("SettingsView_ProxySettings_PortHeader", resourceCulture);
            }
        }
        
        public static string SettingsView_ProxySettings_ServerHeader {
            get {
                return ResourceManager.GetString("SettingsView_ProxySettings_ServerHeader", resourceCulture);
            }
        }
        
        public static string SettingsView_ProxySettings_UsernameHeader {
            get {
                return ResourceManager.GetString("SettingsView_ProxySettings_UsernameHeader", resourceCulture);
            }
        }
        
        public static string SettingsView_RunOnStartupLabel {
            get {
                return ResourceManager.GetString("SettingsView_RunOnStartupLabel", resourceCulture);
            }
        }
        
        public static string SettingsView_TextBlock_OfflineCatalogDirectory {
            get {
                return ResourceManager.GetString("SettingsView_TextBlock.OfflineCatalogDirectory", resourceCulture);
            }
        }
        
        public static string SettingsView_ThemeHeader {
            get {
                return ResourceManager.GetString("SettingsView_ThemeHeader", resourceCulture);
            }
        }
        
        public static string SettingsView_ToastLabel {
            get {
                return ResourceManager.GetString("SettingsView_ToastLabel", resourceCulture);
            }
        }
        
        public static string SettingsView_ViewScopeHeader {
            get {
                return ResourceManager.GetString("SettingsView_ViewScopeHeader", resourceCulture);
            }
        }
        
        public static string SettingsViewModel_OnBrowseUpdateCatalogFolderCommand_Select_Offline_Update_Catalog_location {
            get {
                return ResourceManager.GetString("SettingsViewModel_OnBrowseUpdateCatalogFolderCommand_Select_Offline_Update_Cat" +
                        "alog_location", resourceCulture);
            }
        }
        
        public static string SettingsViewModel_SelectedLanguage_Do_you_want_to_switch_languages_ {
            get {
                return ResourceManager.GetString("SettingsViewModel_SelectedLanguage_Do_you_want_to_switch_languages_", resourceCulture);
            }
        }
        
        public static string SystemTrayService___0___updates_pending_tooltip {
            get {
                return ResourceManager.GetString("SystemTrayService___0___updates_pending_tooltip", resourceCulture);
            }
        }
        
        public static string SystemTrayService_CreateContextMenu_Exit {
            get {
                return ResourceManager.GetString("SystemTrayService_CreateContextMenu_Exit", resourceCulture);
            }
        }
        
        public static string SystemTrayService_CreateContextMenu_Open {
            get {
                return ResourceManager.GetString("SystemTrayService_CreateContextMenu_Open", resourceCulture);
            }
        }
        
        public static string SystemTrayService_OnStatusUpdate_Not_Connected___Unable_to_connect_to_update_server {
            get {
                return ResourceManager.GetString("SystemTrayService_OnStatusUpdate_Not_Connected___Unable_to_connect_to_update_s" +
                        "erver", resourceCulture);
            }
        }
        
        public static string SystemTrayService_ShowSystemTray_BridaLia {
            get {
                return ResourceManager.GetString("SystemTrayService_ShowSystemTray_BridaLia", resourceCulture);
            }
        }
        
        public static string SystemTrayService_ShowSystemTray_Garrolor_Universal_Updater {
            get {
                return ResourceManager.GetString("SystemTrayService_ShowSystemTray_Garrolor_Universal_Updater", resourceCulture);
            }
        }
        
        public static string SystemTrayService_ShowSystemTray_Hide {
            get {
                return ResourceManager.GetString("SystemTrayService_ShowSystemTray_Hide", resourceCulture);
            }
        }
        
        public static string TerminateHostApp_ForceCloseButton {
            get {
                return ResourceManager.GetString("TerminateHostApp_ForceCloseButton", resourceCulture);
            }
        }
        
        public static string TerminateHostApp_WaitingMessage {
            get {
                return ResourceManager.GetString("TerminateHostApp_WaitingMessage", resourceCulture);
            }
        }
        
        public static string UpdateNoticiationService_CreateToast_Click_to_install {
            get {
                return ResourceManager.GetString("UpdateNoticiationService_CreateToast_Click_to_install", resourceCulture);
            }
        }
        
        public static string UpdateNoticiationService_CreateToast_Click_to_view {
            get {
                return ResourceManager.GetString("UpdateNoticiationService_CreateToast_Click_to_view", resourceCulture);
            }
        }
        
        public static string UpdateNoticiationService_CreateToast_New_build___0___available_for_download_ {
            get {
                return ResourceManager.GetString("UpdateNoticiationService_CreateToast_New_build___0___available_for_download_", resourceCulture);
            }
        }
        
        public static string UpdateNoticiationService_CreateToast_There_are__0__updates_available {
            get {
                return ResourceManager.GetString("UpdateNoticiationService_CreateToast_There_are__0__updates_available", resourceCulture);
            }
        }
        
        public static string VersionInfo_AvailableUpdate {
            get {
                return ResourceManager.GetString("VersionInfo_AvailableUpdate", resourceCulture);
            }
        }
        
        public static string VersionInfo_MajorReleasedate {
            get {
                return ResourceManager.GetString("VersionInfo_MajorReleasedate", resourceCulture);
            }
        }
        
        public static string VersionInfo_Platform {
            get {
                return ResourceManager.GetString("VersionInfo_Platform", resourceCulture);
            }
        }
        
        public static string VersionInfo_ReleaseDate {
            get {
                return ResourceManager.GetString("VersionInfo_ReleaseDate", resourceCulture);
            }
        }
        
        public static string VersionInfo_Size {
            get {
                return ResourceManager.GetString("VersionInfo_Size", resourceCulture);
            }
        }
        
        public static string VersionInfo_ToggleNotifications {
            get {
                return ResourceManager.GetString("VersionInfo_ToggleNotifications", resourceCulture);
            }
        }
        
        public static string VersionInfo_Version {
            get {
                return ResourceManager.GetString("VersionInfo_Version", resourceCulture);
            }
        }
        
        public static string VersionInfoWindowViewModel_Selected_INSTALLED_DATE {
            get {
                return ResourceManager.GetString("VersionInfoWindowViewModel_Selected_INSTALLED_DATE", resourceCulture);
            }
        }
        
        public static string WebSocketService_Initialize_Unable_to_connect_to_automatic_update_notification_server__You_will_have_to_check_for_updates_manually {
            get {
                return ResourceManager.GetString("WebSocketService_Initialize_Unable_to_connect_to_automatic_update_notification" +
                        "_server__You_will_have_to_check_for_updates_manually", resourceCulture);
            }
        }
    }
}
