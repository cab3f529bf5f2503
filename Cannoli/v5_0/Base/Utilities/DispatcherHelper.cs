using System;
using System.Windows;
using Cannoli.v5_0.Interfaces;

namespace Cannoli.v5_0.Base.Utilities
{
    /// <summary>
    /// Runs work on the application's UI thread: directly when already there, otherwise
    /// synchronously through the application dispatcher.
    /// </summary>
    public class DispatcherHelper : IDispatcherHelper
    {
        public void Invoke(Action i_Action)
        {
            var dispatcher = Application.Current?.Dispatcher;

            if (dispatcher == null || dispatcher.CheckAccess()) { i_Action(); }
            else                                               { dispatcher.Invoke(i_Action); }
        }
    }
}
