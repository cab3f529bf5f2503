using System.Windows;

namespace AppPackageControl.Themes
{
    /// <summary>
    /// Hands the template's link clicks to the AppPackageControl the template belongs to.
    /// </summary>
    public partial class Generic
    {
        private static AppPackageControl Owner(object i_Sender) => (i_Sender as FrameworkElement)?.TemplatedParent as AppPackageControl;

        private void WhatsNew_Click(object i_Sender, RoutedEventArgs i_E) => Owner(i_Sender)?.OnWhatsNewClicked();

        private void LearnMore_Click(object i_Sender, RoutedEventArgs i_E) => Owner(i_Sender)?.OnLearnMoreClicked();

        private void Forums_Click(object i_Sender, RoutedEventArgs i_E) => Owner(i_Sender)?.OnForumsClicked();

        private void IdeaCenter_Click(object i_Sender, RoutedEventArgs i_E) => Owner(i_Sender)?.OnIdeaCenterClicked();
    }
}
