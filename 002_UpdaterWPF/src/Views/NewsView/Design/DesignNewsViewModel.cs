namespace Updater.WPF.Views.NewsView.Design
{
	/// <summary>
	/// Description of DesignNewsViewModel.
	/// </summary>
	public class DesignNewsViewModel : NewsViewModel
	{
		/// <summary>
		/// Parameterless subclass for design-time data binding; runs no setup.
		/// </summary>
		public DesignNewsViewModel()
		{
			
		}
	}
}
