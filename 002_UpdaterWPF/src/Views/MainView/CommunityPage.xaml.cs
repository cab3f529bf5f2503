/*
 * Code-behind for a community page that replays its intro storyboard each time the sending grid
 * becomes hit-testable again.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace Updater.WPF.Views.MainView
{
	/// <summary>
	/// Interaction logic for CommunityPage.xaml
	/// </summary>
	public partial class CommunityPage : UserControl
	{
		public CommunityPage()
		{
			InitializeComponent();
		}

		private void CommunityView_IsHitTestVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			var myGrid = sender as Grid;
			// A change to not hit-testable returns without starting any animation.
			if (myGrid.IsHitTestVisible == false)
			{
				return;
			}
			var myStoryboard = (Storyboard)FindResource("CommunityIntro");
			BeginStoryboard(myStoryboard);
		}
	}
}
