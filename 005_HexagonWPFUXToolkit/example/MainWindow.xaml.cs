using System.Windows;

namespace Hexagon.WPF.UXToolkit.Example
{
    /// <summary>
    /// One window that uses each behaviour of the toolkit, PillBorder and the two shader effects.
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
        }
    }
}
