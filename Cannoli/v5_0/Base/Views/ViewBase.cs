using System;
using System.Windows.Controls;

namespace Cannoli.v5_0.Base.Views
{
    /// <summary>
    /// User control whose DataContext is the container's instance of GetViewModelType(), set in
    /// the constructor.
    /// </summary>
    public abstract class ViewBase : UserControl
    {
        protected ViewBase()
        {
            ViewModelAttacher.Attach(this, GetViewModelType());
        }

        public abstract Type GetViewModelType();
    }
}
