/*
 * Design-time KeysViewModel subclass that adds nothing to its base.
 */
namespace Updater.WPF.Views.KeysView.Design
{
    public class DesignKeysViewModel : KeysViewModel
    {
        public DesignKeysViewModel()
        {
        }
    }
}
