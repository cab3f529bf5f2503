/*
 * Keeps a ListBox's selection in view. Every SelectionChanged scrolls the first entry of
 * SelectedItems into view, and the handler is removed on detach.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interactivity;

// ReSharper disable once CheckNamespace
namespace Hexagon.WPF.UXToolkit.Behaviors
{
    public class ListBoxScrollToSelectedItemBehavior
        : Behavior<ListBox>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.SelectionChanged += ScrollIntoView;
        }

        private void ScrollIntoView(object sender, RoutedEventArgs e)
        {
            // Clearing the selection also raises the event, and with nothing selected there is
            // nothing to scroll to.
            if (AssociatedObject.SelectedItems.Count == 0) return;
            AssociatedObject.ScrollIntoView(AssociatedObject.SelectedItems[0]);
        }

        protected override void OnDetaching()
        {
            AssociatedObject.SelectionChanged -= ScrollIntoView;
        }
    }
}
