using System;
using System.Windows.Controls;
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
		}

		public override Type GetViewModelType()
		{
			// Tells the base view which view model type backs this view.
			return typeof(NewsViewModel);
		}

		#endregion methods
	}
}
