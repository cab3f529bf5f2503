/*
 * Runs actions on the UI thread. The dispatcher comes from Init or the setter, or else lazily from
 * the current application's main window. RunOnUi runs the action inline when already on that
 * thread, and otherwise blocks on Dispatcher.Invoke until it finishes.
 */
using System;
using System.Windows;
using System.Windows.Threading;

namespace Updater.WPF.Services
{
    public static class DispatcherService
    {
        private static Dispatcher _dispatcher;

        public static Dispatcher Dispatcher
        {
            get { return _dispatcher ?? ( _dispatcher = Application.Current?.MainWindow?.Dispatcher ); }

            set => _dispatcher = value;
        }

        public static void Init( Window i_UiThreadWindow )
        {
            _dispatcher = i_UiThreadWindow.Dispatcher;
        }

        public static void RunOnUi( Action i_Action )
        {
            Dispatcher d = Dispatcher;

            if ( d is null )
            {
                throw new Exception( "Cannot use Dispatcher service without calling DispatcherService.Init() first" );
            }

            if ( d.CheckAccess() )
            {
                i_Action();
            }
            else
            {
                d.Invoke( i_Action );
            }
        }
    }
}
