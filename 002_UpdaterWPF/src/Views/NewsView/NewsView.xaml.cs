using System;
using Cannoli.v5_0.Base.Views;

namespace Updater.WPF.Views.NewsView
{
	/// <summary>
	/// Interaction logic for NewsView.xaml
	/// </summary>
	public partial class NewsView : ViewBase
	{
		#region methods

		public NewsView()
		{
			InitializeComponent();

			// The slideshow runs only while the news is on screen.
			IsVisibleChanged += (i_Sender, i_E) =>
			{
				if ((bool)i_E.NewValue)
				{
					(DataContext as NewsViewModel)?.EnableNews();
				}
				else
				{
					(DataContext as NewsViewModel)?.DisableNews();
				}
			};
		}

		public override Type GetViewModelType()
		{
			// Tells the base view which view model type backs this view.
			return typeof(NewsViewModel);
		}

		#endregion methods
	}
}
