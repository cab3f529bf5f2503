/*
 * Puts a mouse-following highlight shader on a FrameworkElement. Mouse events on the element feed
 * the shader. Entering restores the configured brightness and leaving sets it to zero. Each move
 * sends the pointer position as a fraction of the element's size, together with color, radius and
 * brightness. OnChanged forwards property edits while the behavior is attached, and OnDetaching
 * unhooks the handlers and drops the effect.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interactivity;
using System.Windows.Media;

namespace Updater.WPF.Effects
{
    public class HighlightMouseBehavior : Behavior<FrameworkElement>
    {
        public static readonly DependencyProperty RadiusProperty =
            DependencyProperty.Register("Radius", typeof(Double), typeof(HighlightMouseBehavior),
                new UIPropertyMetadata(OnChanged));

        public static readonly DependencyProperty BrightnessProperty =
            DependencyProperty.Register("Brightness", typeof(Double), typeof(HighlightMouseBehavior),
                new UIPropertyMetadata(OnChanged));

        public static readonly DependencyProperty HighlightColorProperty =
            DependencyProperty.Register("HighlightColor", typeof(Color), typeof(HighlightMouseBehavior),
                new UIPropertyMetadata(OnChanged));

        /// <summary>
        /// Set in OnAttached and cleared in OnDetaching; the mouse handlers and OnChanged all write
        /// through it.
        /// </summary>
        private HighlightMouseShaderEffect _effect;

        public Double Radius
        {
            get => (Double) GetValue(RadiusProperty);

            set => SetValue(RadiusProperty, value);
        }

        public Double Brightness
        {
            get => (Double) GetValue(BrightnessProperty);

            set => SetValue(BrightnessProperty, value);
        }

        public Color HighlightColor
        {
            get => (Color) GetValue(HighlightColorProperty);
            set => SetValue(HighlightColorProperty, value);
        }


        protected override void OnAttached()
        {
            AssociatedObject.MouseEnter += AssociatedObject_MouseEnter;
            AssociatedObject.MouseLeave += AssociatedObject_MouseLeave;
            AssociatedObject.MouseMove += AssociatedObject_MouseMove;
            // Until a mouse event or property change copies the behavior's values in, the effect
            // uses its own defaults: radius 0, brightness 1, center (0.5, 0.5).
            _effect = new HighlightMouseShaderEffect();
            AssociatedObject.Effect = _effect;
        }

        protected override void OnDetaching()
        {
            AssociatedObject.MouseEnter -= AssociatedObject_MouseEnter;
            AssociatedObject.MouseLeave -= AssociatedObject_MouseLeave;
            AssociatedObject.MouseMove -= AssociatedObject_MouseMove;
            // Clearing _effect makes OnChanged ignore later property changes; the element drops
            // the effect with it.
            AssociatedObject.Effect = null;
            _effect = null;
        }

        private void AssociatedObject_MouseLeave(Object i_Sender, MouseEventArgs i_E)
        {
            // Zero brightness dims the highlight while the shader keeps the last center, color and
            // radius.
            _effect.Brightness = 0.0;
        }

        private void AssociatedObject_MouseEnter(Object i_Sender, MouseEventArgs i_E)
        {
            _effect.Brightness = Brightness;
        }

        private void AssociatedObject_MouseMove(Object i_Sender, MouseEventArgs i_E)
        {
            Point position = i_E.GetPosition(AssociatedObject);
            // Converts pixels to fractions of the element's size; for example, (50, 30) on a
            // 200x120 element becomes (0.25, 0.25).
            position.X /= AssociatedObject.ActualWidth;
            position.Y /= AssociatedObject.ActualHeight;

            _effect.Center = position;
            // Every move re-sends color, radius and brightness, so the shader shows the behavior's
            // current values as soon as the pointer moves.
            _effect.HighlightColor = HighlightColor;
            _effect.Radius = Radius;
            _effect.Brightness = Brightness;
        }

        private static void OnChanged(DependencyObject i_D,
            DependencyPropertyChangedEventArgs i_E)
        {
            HighlightMouseBehavior behavior = i_D as HighlightMouseBehavior;
            // Values set before attaching arrive here with no effect yet; the mouse handlers copy
            // them in later.
            if (behavior?._effect == null)
            {
                return;
            }

            behavior._effect.HighlightColor = behavior.HighlightColor;
            behavior._effect.Radius = behavior.Radius;
            // While the mouse is outside the highlight stays dimmed; MouseEnter brings it back.
            behavior._effect.Brightness = behavior.AssociatedObject.IsMouseOver ? behavior.Brightness : 0.0;
        }
    }
}
