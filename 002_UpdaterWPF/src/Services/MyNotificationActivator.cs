/*
 * Handles toast notification clicks through a COM-visible activator with a fixed GUID. The
 * constructor resolves the update service and main view model from the IoC container, so that
 * container must be ready before the activator is created. OnActivated moves its work onto the
 * application dispatcher. Empty arguments just show the window. Arguments of the form
 * action=update carry a package identity, which is looked up across every product's packages; a
 * match is handed to the main view model's download command.
 */
using Cannoli.v5_0;
using DesktopNotifications;
using Microsoft.Toolkit.Uwp.Notifications;
using NLog;
using System;
using System.Runtime.InteropServices;
using System.Windows;
using HexagonUpdater.Models;
using Microsoft.QueryStringDotNET;

namespace Updater.WPF.Services
{
    [ClassInterface( ClassInterfaceType.None )]
    [ComSourceInterfaces( typeof( NotificationActivator.INotificationActivationCallback ) )]
    [Guid( "1c18ed8a-f8c1-44f8-b9cd-d92d904101a3" )]
    [ComVisible( true )]
    public class MyNotificationActivator : NotificationActivator
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        private readonly UpdateServiceViewModel _updateService;
        private Views.MainView.MainViewModel _mainViewModel;

        public MyNotificationActivator()
        {
            _updateService = IoC.Current.Container.GetInstance<UpdateServiceViewModel>();
            _mainViewModel = IoC.Current.Container.GetInstance<Views.MainView.MainViewModel>();
        }

        public override void OnActivated( string i_InvokedArgs, NotificationUserInput i_UserInput, string i_AppUserModelId )
        {
            // Invoke is synchronous, so the activation call returns only after the UI-thread work
            // has completed.
            Application.Current.Dispatcher.Invoke( () =>
            {
                Logger.Debug( "Toast clicked" );

                // Obtain the arguments from the notification
                if ( i_InvokedArgs.Length == 0 )
                {
                    Logger.Debug(" No arguments so showing UI");
                    SystemTrayService.OnShowUiCommand();
                    return;
                }

                QueryString args = QueryString.Parse( i_InvokedArgs );

                // Any action other than "update" falls through the switch and does nothing.
                switch ( args["action"] )
                {
                    case "update":
                        string appPackageId = args["appPackage"];
                        Logger.Debug(" Received package ID (" + appPackageId + ")");
                        AppPackage appPackage = GetAppPackage( appPackageId );
                        // The window is shown even when no package matches the identity.
                        SystemTrayService.OnShowUiCommand();
                        
                        if ( appPackage != null )
                        {
                            Logger.Debug(
                                $" Located package ({appPackage.DisplayName}) with state {appPackage.State}");
                            Logger.Debug(" Attempting to download latest package version -> " + appPackage.DownloadInfo?.RemoteVersion);
                            _mainViewModel.DownloadUpdateCommand.Execute( appPackage );
                        }
                        break;
                }
            } );
        }

        /// <summary>
        /// Searches each product's packages in order and returns the first package whose Identity
        /// equals the argument, or null when none matches.
        /// </summary>
        private AppPackage GetAppPackage( string i_AppPackageId )
        {
            foreach ( ProductRemote productRemote in _updateService.AllAppsCollections )
            {
                foreach ( AppPackage appPackage in productRemote.Packages )
                {
                    if ( appPackage.Identity == i_AppPackageId )
                    {
                        return appPackage;
                    }
                }
            }

            return null;
        }
    }
}
