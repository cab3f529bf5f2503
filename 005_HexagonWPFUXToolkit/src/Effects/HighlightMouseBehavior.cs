/*
 * Lights up the area under the mouse pointer on the attached element through a
 * HighlightMouseShaderEffect. While the pointer is over the element, each MouseMove converts its
 * position to fractions of the element's size. That position goes to the effect together with
 * HighlightColor, Radius and Brightness. Leaving the element stops tracking and sets the effect's
 * brightness to 0, and entering restores it. Property changes after attachment reach the effect
 * through OnChanged, which keeps brightness at 0 while the pointer is outside.
 */
using System.Windows;
using System.Windows.Input;
using System.Windows.Interactivity;
using System.Windows.Media;

// ReSharper disable once CheckNamespace
namespace Hexagon.WPF.UXToolkit.Effects
{
    public class HighlightMouseBehavior : Behavior<FrameworkElement>
    {
        private HighlightMouseShaderEffect _effect;

        public static readonly DependencyProperty RadiusProperty = DependencyProperty.Register("Radius",
            typeof(double), typeof(HighlightMouseBehavior),
            new UIPropertyMetadata(OnChanged));

        public double Radius
        {
            get { return (double)GetValue(RadiusProperty); }
            set { SetValue(RadiusProperty, value); }
        }

        public static readonly DependencyProperty BrightnessProperty = DependencyProperty.Register("Brightness",
            typeof(double), typeof(HighlightMouseBehavior),
            new UIPropertyMetadata(OnChanged));


        public double Brightness
        {
            get { return (double)GetValue(BrightnessProperty); }
            set { SetValue(BrightnessProperty, value); }
        }

        public static readonly DependencyProperty HighlightColorProperty = DependencyProperty.Register("HighlightColor",
            typeof(Color), typeof(HighlightMouseBehavior),
            new UIPropertyMetadata(OnChanged));

        public Color HighlightColor
        {
            get { return (Color)GetValue(HighlightColorProperty); }
            set { SetValue(HighlightColorProperty, value); }
        }

        /// <summary>
        /// MouseMove is subscribed here and again on every MouseEnter, once at most.
        /// </summary>
        protected override void OnAttached()
        {
            AssociatedObject.MouseEnter += AssociatedObject_MouseEnter;
            AssociatedObject.MouseLeave += AssociatedObject_MouseLeave;
            AssociatedObject.MouseMove += AssociatedObject_MouseMove;

            _effect = new HighlightMouseShaderEffect();
            // Values set on the behavior before this point are not copied in. The effect keeps its
            // own defaults (centre 0.5, 0.5, radius 0, brightness 1) until the first mouse event
            // or property change.
            AssociatedObject.Effect = _effect;
        }

        protected override void OnDetaching()
        {
            AssociatedObject.MouseEnter -= AssociatedObject_MouseEnter;
            AssociatedObject.MouseLeave -= AssociatedObject_MouseLeave;
            AssociatedObject.MouseMove -= AssociatedObject_MouseMove;

            // Removing the effect returns the element to plain rendering.
            AssociatedObject.Effect = null;
            _effect = null;
        }

        private void AssociatedObject_MouseLeave(object sender, MouseEventArgs e)
        {
            // This stops position updates while the pointer is outside, and MouseEnter subscribes
            // again.
            AssociatedObject.MouseMove -= AssociatedObject_MouseMove;
            _effect.Brightness = 0;
        }

        private void AssociatedObject_MouseEnter(object sender, MouseEventArgs e)
        {
            AssociatedObject.MouseMove -= AssociatedObject_MouseMove;
            AssociatedObject.MouseMove += AssociatedObject_MouseMove;
            _effect.Brightness = Brightness;
        }


        void AssociatedObject_MouseMove(object i_Sender, MouseEventArgs i_E)
        {
            var pos = i_E.GetPosition(AssociatedObject);

            // For example, a point at (50, 25) on a 200 by 100 element becomes (0.25, 0.25), in
            // the same relative space as the effect's default centre of 0.5, 0.5.
            pos.X /= AssociatedObject.ActualWidth;
            pos.Y /= AssociatedObject.ActualHeight;

            _effect.Center = pos;

            _effect.HighlightColor = HighlightColor;
            _effect.Radius = Radius;
            _effect.Brightness = Brightness;
        }

        private static void OnChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var behavior = d as HighlightMouseBehavior;
            if (behavior._effect == null) return;
            behavior._effect.HighlightColor = behavior.HighlightColor;
            behavior._effect.Radius = behavior.Radius;
            // Brightness is applied only while the pointer is over the element, so a change made
            // while it is elsewhere does not light the effect up.
            behavior._effect.Brightness = behavior.AssociatedObject.IsMouseOver ? behavior.Brightness : 0;
        }
    }
}
