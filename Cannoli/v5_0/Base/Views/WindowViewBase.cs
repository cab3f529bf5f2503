using System;
using System.Windows;

namespace Cannoli.v5_0.Base.Views
{
    /// <summary>
    /// Window whose DataContext is the container's instance of GetViewModelType(), set in the
    /// constructor so it can be read right after the window is created.
    /// </summary>
    public abstract class WindowViewBase : Window
    {
        /// <param name="i_Flag">Passed as false by every view; no behaviour depends on it.</param>
        protected WindowViewBase(bool i_Flag)
        {
            ViewModelAttacher.Attach(this, GetViewModelType());
        }

        public abstract Type GetViewModelType();
    }
}
