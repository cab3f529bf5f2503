/*
 * Code-behind for the version info window. It binds to VersionInfoWindowViewModel, and when the
 * MajorDate element loads, it hides that element and its divider if the selected package's
 * DownloadInfo has no major release date.
 */
using System;
using System.Windows.Controls;
using Cannoli.v5_0.Base.Views;
using NLog;
using Updater.WPF.Views.MainView;

namespace Updater.WPF.Views.VersionInfoWindow
{
	/// <summary>
	/// Interaction logic for VersionInfoWindow.xaml
	/// </summary>
	public partial class VersionInfoWindow : WindowViewBase
	{
		#region methods

		public VersionInfoWindow()
			: base(false)
		{
			InitializeComponent();
		}

		public override Type GetViewModelType()
		{
			return typeof(VersionInfoWindowViewModel);
		}

		#endregion methods

		private void MajorDate_Loaded(object sender, System.Windows.RoutedEventArgs e)
		{

			// A null anywhere along this chain yields null, which takes the collapse path below.
			var majorReleaseDate = (DataContext as VersionInfoWindowViewModel)?.Selected?.DownloadInfo?.MajorReleaseDateTime?.ToString();


			if (string.IsNullOrEmpty(majorReleaseDate))
			{
				this.MajorDate.Visibility = System.Windows.Visibility.Collapsed;
				this.MajorDateDivider.Visibility = System.Windows.Visibility.Collapsed;
			}
		}
	}
}
