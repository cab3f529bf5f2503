/*
 * Manages one tray icon for the WPF app through static state, so every member acts on the same
 * icon and menu. The static constructor resolves the mediator and subscribes to notification-count
 * and connection-status messages. Those messages redraw the icon and tooltip on the UI thread, but
 * only while an icon exists. ShowSystemTray builds the icon once, ties its disposal to app exit
 * and unhandled dispatcher exceptions, and keeps the first menu item reading Open or Hide to match
 * the main window. OnShowUiCommand is reached from the menu, a double-click and a balloon click;
 * it brings the window forward, hides it, or asks the mediator to show it.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows;

using Cannoli.v5_0.Interfaces;

using Updater.WPF.Mediator.EnumMessages;
using Updater.WPF.Views.MainView;

using Point = System.Drawing.Point;
using WMPoint = System.Windows.Point;
using static Updater.WPF.Properties.Resources;
using Cannoli.v5_0;
using Application = System.Windows.Application;

namespace Updater.WPF.Services
{
    public static class SystemTrayService
    {
        #region Fields

        /// <summary>
        /// Null whenever no tray icon is shown; the message handlers, ShowSystemTray and
        /// DisposeSystemTray all test this field.
        /// </summary>
        private static System.Windows.Forms.NotifyIcon _notifyIcon;
        private static readonly IMediator Mediator;
        /// <summary>
        /// Kept in a field so its text can switch between Open and Hide as the window changes.
        /// </summary>
        private static System.Windows.Forms.MenuItem _menuOpen;

        #endregion

        #region Pinvoke

        /// <summary>
        /// Used with the next import by ApplicationIsActivated to find which process owns the
        /// foreground window.
        /// </summary>
        [DllImport("user32.dll", ExactSpelling = true, CharSet = CharSet.Auto)]
        private static extern IntPtr GetForegroundWindow();

        [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern int GetWindowThreadProcessId(IntPtr i_Handle, out int i_ProcessId);

        #endregion

        static SystemTrayService()
        {
            // Runs on first use of the class, such as the first ShowSystemTray call, so the
            // mediator must already be registered in the container by then.
            Mediator = IoC.Current.Container.GetInstance<IMediator>();
            Mediator.Register<string>(nameof(GraphicsService.OnNotificationAdded), OnNotificationAdded);
            Mediator.Register<string>(nameof(ConnectionStatusManager.ConnectionStatusUpdate), OnStatusUpdate);
        }

        private static void OnNotificationAdded(object i_Obj)
        {
            if(_notifyIcon == null) { return; }

            // Anything other than a boxed int yields null, which is then drawn and formatted as
            // the count.
            int? notificationNumber = i_Obj as int?;
            DispatcherService.RunOnUi(() =>
            {
                _notifyIcon.Icon = GraphicsService.DrawNumber(notificationNumber);
                _notifyIcon.Text = string.Format(SystemTrayService___0___updates_pending_tooltip, notificationNumber);
            });
        }

        private static void OnStatusUpdate(object i_Obj)
        {
            if(_notifyIcon == null) { return; }
            // A null status takes the disconnected branch, the same as false.
            bool? isConnected = i_Obj as bool?;
            DispatcherService.RunOnUi(() =>
            {
                // The connected case only restores the tooltip; the icon keeps whatever was drawn
                // last.
                if(isConnected == true) { _notifyIcon.Text = SystemTrayService_ShowSystemTray_BridaLia; }
                else
                {
                    _notifyIcon.Icon = GraphicsService.DrawBang();
                    _notifyIcon.Text = SystemTrayService_OnStatusUpdate_Not_Connected___Unable_to_connect_to_update_server;
                }
            });
        }

        private static System.Windows.Forms.ContextMenu CreateContextMenu()
        {
            // DefaultItem shows Open in bold as the menu's default entry.
            _menuOpen = new System.Windows.Forms.MenuItem
            {
                DefaultItem = true,
                Text = SystemTrayService_CreateContextMenu_Open
            };
            _menuOpen.Click += (i_Sender, i_Args) => OnShowUiCommand();

            var menuClose = new System.Windows.Forms.MenuItem(SystemTrayService_CreateContextMenu_Exit);
            menuClose.Click += (i_Sender, i_Args) => OnQuitCommand();

            // WinForms renders a MenuItem whose text is "-" as a separator line.
            var separator = new System.Windows.Forms.MenuItem("-");

            var menu = new System.Windows.Forms.ContextMenu
            {
                MenuItems =
                {
                    _menuOpen, 
                    separator,
                    menuClose
                }
            };
            return menu;
        }

        public static void ShowSystemTray(App i_App)
        {
            // A repeated call leaves an existing icon untouched.
            if(_notifyIcon != null) { return; }

            _notifyIcon = new System.Windows.Forms.NotifyIcon
            {
                Icon           = GraphicsService.DefaultIcon,
                ContextMenu    = CreateContextMenu(),
                Visible        = true,
                Text           = SystemTrayService_ShowSystemTray_BridaLia
            };
            _notifyIcon.DoubleClick       += (i_Sender, i_Args) => OnShowUiCommand();
            _notifyIcon.BalloonTipClicked += (i_Sender, i_Args) => OnShowUiCommand();

            // Every newly created icon adds these handlers again. DisposeSystemTray checks for
            // null, so calls after the first do nothing.
            i_App.Exit += (i_Sender, i_Args) => DisposeSystemTray();
            i_App.DispatcherUnhandledException += (i_Sender, i_Args) => DisposeSystemTray();

            var window = Application.Current.MainWindow as MainView;
            // Hooked only when no handler is set yet, so later shows keep the first one.
            if(window != null && window.WindowStateChanged == null)
            {
                window.WindowStateChanged = () =>
                {
                    // When the window is minimized or not visible, the item reads Open; otherwise
                    // the window is up and the item offers Hide.
                    if(Application.Current.MainWindow.WindowState == WindowState.Minimized || Application.Current.MainWindow.Visibility != Visibility.Visible) { _menuOpen.Text = SystemTrayService_CreateContextMenu_Open; }
                    else                                                                                                                                     { _menuOpen.Text = SystemTrayService_ShowSystemTray_Hide; }
                };
            }
        }

        private static void OnQuitCommand() { Application.Current.Shutdown(); }

        public static void DisposeSystemTray()
        {
            if(_notifyIcon != null)
            {
                // The icon image is disposed first, then the NotifyIcon. Clearing the field stops
                // the message handlers and lets a later ShowSystemTray build a fresh icon.
                _notifyIcon.Icon?.Dispose();
                _notifyIcon?.Dispose();
                _notifyIcon = null;
            }
        }

        public static bool ApplicationIsActivated()
        {
            IntPtr activatedHandle = GetForegroundWindow();
            // A zero handle means there is no foreground window, which counts as not activated.
            if(activatedHandle == IntPtr.Zero) { return false; }

            var procId          = Process.GetCurrentProcess().Id;
            int activeProcId;
            // The return value is a thread id and is not used; only the process id from the out
            // parameter is compared.
            GetWindowThreadProcessId(activatedHandle, out activeProcId);

            return activeProcId == procId;
        }

        /// <summary>
        /// Picks one of four actions from the window's visibility, state and focus. When the window
        /// is not visible, showing it is left to the ShowMainWindow mediator message.
        /// </summary>
        public static async Task OnShowUiCommand()
        {
            // Creates the main window if none exists yet, so the checks below always have one.
            if(Application.Current.MainWindow == null) { Application.Current.MainWindow = new MainView(); }

            // Visible, minimized and behind another app: restore the window, then bring it
            // forward.
            if(Application.Current.MainWindow.Visibility == Visibility.Visible && !ApplicationIsActivated() && Application.Current.MainWindow.WindowState == WindowState.Minimized)
            {
                Application.Current.MainWindow.WindowState = WindowState.Normal;
                Application.Current.MainWindow.Activate();
                Application.Current.MainWindow.Topmost = true;  // important
                // Briefly making the window topmost pulls it above other apps' windows. Yielding
                // lets the dispatcher apply that before Topmost is cleared, so the window does not
                // stay on top.
                await Task.Yield();
                Application.Current.MainWindow.Topmost = false;
            }
            else if(Application.Current.MainWindow.Visibility == Visibility.Visible && !ApplicationIsActivated())
            {
                // Visible but behind another app's window: bring it forward without changing its
                // state.
                Application.Current.MainWindow.Activate();
                Application.Current.MainWindow.Topmost = true;  // important
                await Task.Yield();
                Application.Current.MainWindow.Topmost = false;
            }
            else if(Application.Current.MainWindow.Visibility == Visibility.Visible)
            {
                // Visible and already in front: a tray click hides the window, and the menu item
                // goes back to Open.
                _menuOpen.Text                              = SystemTrayService_CreateContextMenu_Open;
                Application.Current.MainWindow.Visibility = Visibility.Collapsed;
            }
            else { Mediator.TriggerColleagues(WindowEvents.ShowMainWindow); }
        }
    }
}
