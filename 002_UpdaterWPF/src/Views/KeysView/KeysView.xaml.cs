/*
 * Code-behind for the access key view; it loads the XAML and names KeysViewModel as its view
 * model.
 */
using System;
using System.Windows;
using Cannoli.v5_0.Base.Views;

namespace Updater.WPF.Views.KeysView
{
    /// <summary>
    /// Interaction logic for KeysView.xaml
    /// </summary>
    public partial class KeysView : ViewBase
    {
        public KeysView() => InitializeComponent();
        
        public override Type GetViewModelType() => typeof(KeysViewModel);
    }
}
