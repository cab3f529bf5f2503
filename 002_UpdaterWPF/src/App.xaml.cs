using System;
using System.Windows;
using Cannoli.Services;
using Cannoli.Services.MessageBox;
using Cannoli.v5_0;
using Cannoli.v5_0.Base.Utilities;
using Cannoli.v5_0.Base.ViewModels.Dynamic;
using Cannoli.v5_0.Interfaces;
using DesktopNotifications;
using HexagonUpdater.Models.Interfaces;
using Microsoft.Practices.Unity;
using NLog;
using Updater.WPF.Services;
using Updater.WPF.Utilities;
using Updater.WPF.Views.MainView;

namespace Updater.WPF
{
    /// <summary>
    /// The start: builds the container every view and service resolves from, turns on toasts where
    /// the OS has them, and shows the main window, whose view model starts the first refresh.
    /// </summary>
    public partial class App : Application
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Application user model id that toasts are shown under and activate.
        /// </summary>
        private const string AppUserModelId = "Contoso.UniversalUpdater";

        protected override void OnStartup(StartupEventArgs i_E)
        {
            base.OnStartup(i_E);

            // The container must be published before anything touches the tray service, the
            // settings or the main view: they resolve their parts through IoC.Current.
            var container = new UnityContainer();
            Bootstrap.InitializeUnity(container);
            container
                .RegisterInstance<IMediator>(DynamicViewModelBase.Mediator)
                .RegisterInstance<ITelemetryClient>(AnalyticsService.Client)
                .RegisterType<IDispatcherHelper, DispatcherHelper>(new ContainerControlledLifetimeManager())
                .RegisterType<GlobalSettings>(new ContainerControlledLifetimeManager())
                .RegisterType<UpdateServiceViewModel>(new ContainerControlledLifetimeManager())
                .RegisterType<MainViewModel>(new ContainerControlledLifetimeManager())
                .RegisterType<SignalRService>(new ContainerControlledLifetimeManager())
                .RegisterType<WebContentService>(new ContainerControlledLifetimeManager())
                .RegisterType<InstallService>(new ContainerControlledLifetimeManager());
            IoC.Current = new IoC(container);

            CannoliMessageBox.Service = new MessageBoxService();
            AnalyticsService.Initialize();

            if (Environment.OSVersion.Version.Major >= 10)
            {
                DesktopNotificationManagerCompat.RegisterAumidAndComServer<MyNotificationActivator>(AppUserModelId);
                DesktopNotificationManagerCompat.RegisterActivator<MyNotificationActivator>();
                UpdateNoticiationService.Initialize(AppUserModelId);
            }

            Logger.Info("Starting");
            MainWindow = new MainView();
            MainWindow.Show();
        }
    }
}
