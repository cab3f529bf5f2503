using System;
using System.Windows;
using Cannoli.v5_0.Base.Utilities;
using Cannoli.v5_0.Base.ViewModels.Dynamic;

namespace Cannoli.v5_0.Base.Views
{
    /// <summary>
    /// Gives a view its view model from the container and forwards the view's Loaded and
    /// Unloaded to the view model's Load and UnLoad. Does nothing in the designer.
    /// </summary>
    internal static class ViewModelAttacher
    {
        public static void Attach(FrameworkElement i_View, Type i_ViewModelType)
        {
            if (Designer.IsInDesignModeStatic) { return; }

            i_View.DataContext = IoC.Current.Container.GetInstance(i_ViewModelType);

            i_View.Loaded   += (i_Sender, i_E) => (i_View.DataContext as DynamicViewModelBase)?.Load();
            i_View.Unloaded += (i_Sender, i_E) => (i_View.DataContext as DynamicViewModelBase)?.UnLoad();
        }
    }
}
