/*
 * Design-time subclass of OtherVersionsWindowViewModel that builds it with no services.
 */
namespace Updater.WPF.Views.OtherVersionsWindow.Design
{
	/// <summary>
	/// Description of DesignOtherVersionsWindowViewModel.
	/// </summary>
	public class DesignOtherVersionsWindowViewModel : OtherVersionsWindowViewModel
	{
		public DesignOtherVersionsWindowViewModel()
		{
			
		}
	}
}
