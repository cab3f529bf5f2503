/*
 * Keeps a menu item's check mark in line with an app package's notification subscription. The mark
 * is worked out again whenever the bound AppPackage changes and each time the menu item becomes
 * visible. Because of this, reopening a menu shows the package's current value even if the package
 * changed without a new binding.
 */
using HexagonUpdater.Models;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interactivity;

namespace AppPackageControl.Behaviors
{
    public class ToggleSubscriptionBehavior : Behavior<MenuItem>
    {
        public static readonly DependencyProperty AppPackageProperty = DependencyProperty.Register("AppPackage", typeof(AppPackage), typeof(ToggleSubscriptionBehavior), new UIPropertyMetadata(AppPackageChanged));

        public AppPackage AppPackage
        {
            get { return (AppPackage)GetValue(AppPackageProperty);} set { SetValue(AppPackageProperty, value);}
        }

        private static void AppPackageChanged(DependencyObject i_D ,DependencyPropertyChangedEventArgs i_E)
        {
            var behavior = i_D as ToggleSubscriptionBehavior;

            behavior?.SetCheckedState();
        }

        protected override void OnAttached()
        {
            base.OnAttached();

            // Subscribed on attach and removed on detach, so the handler no longer runs on this
            // menu item once the behavior is detached.
            this.AssociatedObject.IsVisibleChanged += SetChecked;

        }

        protected override void OnDetaching()
        {
            base.OnDetaching();

            this.AssociatedObject.IsVisibleChanged -= SetChecked;
        }

        private void SetChecked(object i_Sender, DependencyPropertyChangedEventArgs i_E)
        {
            // Only the change to visible refreshes the mark; hiding the item leaves it as it is.
            if ((bool) i_E.NewValue)
            {
                SetCheckedState();
            }
        }

        private void SetCheckedState()
        {
            var isInstalled = this.AppPackage.IsInstalled;

            // An explicit subscription choice wins. Only when it is null does install status
            // decide: for example, null and installed gives checked, and null and not installed
            // gives unchecked.
            if (this.AppPackage.SubscribeToNotifications.HasValue)
            {
                this.AssociatedObject.IsChecked = this.AppPackage.SubscribeToNotifications.Value;
                return;
            }

            if (isInstalled)
            {
                this.AssociatedObject.IsChecked = true;
            }
            else
            {
                this.AssociatedObject.IsChecked = false;
            }
        }
    }
}
