using System.Windows;
using HexagonUpdater.DAL.Interfaces;

namespace Updater.WPF.Views.TerminateHostAppWindow
{
    /// <summary>
    ///   Shown by the install while the host program still runs; it closes when the program exits,
    ///   and Force close ends the dialog with a true result, which closes the program instead.
    /// </summary>
    public partial class TerminateHostAppWindow : Window, ITerminateHostAppWindow
    {
        public TerminateHostAppWindow()
        {
            InitializeComponent();
        }

        private void OnForceClose( object i_Sender, RoutedEventArgs i_E )
        {
            DialogResult = true;
        }
    }
}
