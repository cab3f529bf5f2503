/*
 * Makes the Return key act like leaving the TextBox by moving keyboard focus to the next focusable
 * element. With the Text binding's default LostFocus trigger, that focus change is what writes the
 * typed text to the source. Other keys pass through untouched.
 */
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interactivity;

// ReSharper disable once CheckNamespace
namespace Hexagon.WPF.UXToolkit.Behaviors
{
    public class TextBoxEnterKeyUpdateBehavior
        : Behavior<TextBox>
    {
        protected override void OnAttached()
        {
            if (AssociatedObject == null) return;
            base.OnAttached();
            AssociatedObject.KeyDown += AssociatedObject_KeyDown;
        }

        protected override void OnDetaching()
        {
            if (AssociatedObject == null) return;
            AssociatedObject.KeyDown -= AssociatedObject_KeyDown;

            base.OnDetaching();
        }

        private void AssociatedObject_KeyDown(object sender, KeyEventArgs e)
        {
            if (!(sender is TextBox element)) return;

            if (e.Key != Key.Return) return;

            if (e.Key == Key.Return) element.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
        }
    }
}
