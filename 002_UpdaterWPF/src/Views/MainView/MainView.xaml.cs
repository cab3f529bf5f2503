/*
 * Restores the main window's saved size, position and state on load when the saved rectangle still
 * overlaps a screen's working area; otherwise it docks the window to the bottom-right of the
 * primary work area. A mediator ShowMainWindow message puts the window back in the taskbar and
 * restores it. On closing, geometry and state are saved through Settings, and when the tray option
 * is set the window hides instead of closing. WindowStateChanged is raised after state changes and
 * when the window is shown or hidden by these paths.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Linq.Expressions;
using System.Threading.Tasks;
using System.Windows;
using Cannoli.UniversalSettings;
using Cannoli.v5_0.Base.Utilities;
using Cannoli.v5_0.Base.Views;
using Cannoli.v5_0.Interfaces;
using Updater.WPF.Mediator;
using Updater.WPF.Services;

namespace Updater.WPF.Views.MainView
{
    /// <summary>
    ///   Interaction logic for MainView
    /// </summary>
    public partial class MainView
    {
        /// <summary>
        /// Assigned only outside design mode; the closing handler reads RunInSystemTray from it.
        /// </summary>
        private readonly GlobalSettings _globalSettings;

        #region WindowStateFunctions

        /// <summary>
        ///   Callback for when window state (minimized, maximized, etc.) changes
        /// </summary>
        public Action WindowStateChanged { get; set; }

        public MainView() : base( false )
        {
            InitializeComponent();

            // Container lookups, the title and mediator registration run only at run time, not in
            // the designer.
            if ( !Designer.IsInDesignModeStatic )
            {
                var mediator = Cannoli.v5_0.IoC.Current.Container.GetInstance<IMediator>();

                _globalSettings = Cannoli.v5_0.IoC.Current.Container.GetInstance<GlobalSettings>();

                Title = "Contoso Universal Updater";

                DispatcherService.Init( this );

                mediator.Register( Mediator.EnumMessages.WindowEvents.ShowMainWindow, async i_Arg =>
                                                                              {
                                                                                  ShowInTaskbar = true;
                                                                                  Visibility    = Visibility.Visible;

                                                                                  WindowStateChanged?.Invoke();
                                                                                  SystemCommands.RestoreWindow( this );

                                                                                  // Widening by one and shrinking back after
                                                                                  // Task.Yield lets the dispatcher process the restore
                                                                                  // before the size changes again, forcing a fresh
                                                                                  // layout pass.
                                                                                  Width++;
                                                                                  await Task.Yield();
                                                                                  Width--;
                                                                              } );
            }
        }

        public override Type GetViewModelType()
        {
            return typeof( MainViewModel );
        }

        private void MainView_OnLoaded( object i_Sender, RoutedEventArgs i_E )
        {
            // If the saved geometry would be off every screen, the window keeps its current size
            // and its bottom-right corner is aligned with the work area's. For example, an 800x600
            // window in a 1920x1040 work area gets Left 1120 and Top 440.
            if ( IsOnScreen() )
            {
                Width  = Settings.Get<double>( () => Width, 800 );
                Height = Settings.Get<double>( () => Height, 600 );

                Top  = Settings.Get<double>( () => Top, 100 );
                Left = Settings.Get<double>( () => Left, 100 );

                // WindowState is looked up by name because closing stores it as a string rather
                // than through an expression.
                WindowState = Settings.Get( nameof( WindowState ), WindowState );
            }
            else
            {
                var rect = SystemParameters.WorkArea;

                Left = rect.Right - Width;
                Top  = rect.Bottom - Height;
            }
        }

        public bool IsOnScreen()
        {
            // Uses the same defaults as loading so both agree on the geometry; the int casts drop
            // fractional pixels.
            var windowRect = new System.Drawing.Rectangle( ( int )Settings.Get<double>( () => Left, 100 ),
                                ( int )Settings.Get<double>( () => Top, 100 ),
                                ( int )Settings.Get<double>( () => Width, 800 ),
                                ( int )Settings.Get<double>( () => Height, 600 ) );

            return System.Windows.Forms.Screen.AllScreens.Any( i_X => i_X.WorkingArea.IntersectsWith( windowRect ) );
        }

        protected override void OnStateChanged( EventArgs i_E )
        {
            WindowStateChanged?.Invoke();

            base.OnStateChanged( i_E );
        }

        #endregion

        private void ClearSearch_OnClick( object i_Sender, RoutedEventArgs i_E ) => SearchBox.Clear();

        private void MainView_OnClosing( object i_Sender, CancelEventArgs i_E )
        {
            Settings.Set( () => Width );
            Settings.Set( () => Height );

            Settings.Set( () => Top );
            Settings.Set( () => Left );

            Settings.Set( nameof( WindowState ), WindowState.ToString() );
            Settings.Save();

            // Geometry is already saved before this check, so it persists whether the window hides
            // or closes; cancelling keeps the window alive but hidden.
            if ( _globalSettings.RunInSystemTray )
            {
                Visibility    =  Visibility.Hidden;
                WindowStateChanged?.Invoke();

                i_E.Cancel = true;
            }
        }
    }
}
