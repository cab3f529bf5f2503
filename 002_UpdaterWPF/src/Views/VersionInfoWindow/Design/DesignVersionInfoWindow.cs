namespace Updater.WPF.Views.VersionInfoWindow.Design
{
	/// <summary>
	/// Description of DesignVersionInfoWindow.
	/// </summary>
	public class DesignVersionInfoWindow : VersionInfoWindowViewModel
	{
		/// <summary>
		/// Parameterless subclass for design-time data binding; runs no setup.
		/// </summary>
		public DesignVersionInfoWindow()
		{
			
		}
	}
}
