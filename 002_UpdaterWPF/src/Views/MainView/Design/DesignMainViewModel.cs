/*
 * Design-time MainViewModel subclass that adds nothing to its base.
 */
namespace Updater.WPF.Views.MainView.Design
{
    public class DesignMainViewModel : MainViewModel
    {
        public DesignMainViewModel()
        {
        }
    }
}
