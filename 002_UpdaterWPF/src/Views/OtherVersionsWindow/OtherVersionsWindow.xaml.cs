using System;
using Cannoli.v5_0.Base.Views;

namespace Updater.WPF.Views.OtherVersionsWindow
{
	/// <summary>
	/// Interaction logic for OtherVersionsWindow.xaml
	/// </summary>
	public partial class OtherVersionsWindow : WindowViewBase
	{
		#region methods

		public OtherVersionsWindow()
			: base(false)
		{
			InitializeComponent();
		}

		public override Type GetViewModelType()
		{
			return typeof(OtherVersionsWindowViewModel);
		}

		#endregion methods
	}
}
