/*
 * Attaches a tinting pixel shader to a UI element and keeps the shader's tint in step with the
 * behavior's TintColor dependency property. OnAttached builds the effect with the current color,
 * and later changes reach it through OnColorChanged.
 */
using System.Windows;
using System.Windows.Interactivity;
using System.Windows.Media;

namespace Updater.WPF.Effects
{
    internal class ColorChangeBehavior : Behavior<UIElement>
    {
        public static readonly DependencyProperty TintColorProperty =
            DependencyProperty.Register("TintColor", typeof(Color), typeof(ColorChangeBehavior),
                new UIPropertyMetadata(OnColorChanged));

        private ColorChangeShaderEffect _effect;

        public Color TintColor
        {
            get => (Color) GetValue(TintColorProperty);
            set => SetValue(TintColorProperty, value);
        }

        private static void OnColorChanged(DependencyObject i_D,
            DependencyPropertyChangedEventArgs i_E)
        {
            // A color set before OnAttached finds no effect yet, but nothing is lost because
            // OnAttached copies the current TintColor into the new effect.
            if (!(i_D is ColorChangeBehavior behavior) || behavior._effect == null)
            {
                return;
            }

            behavior._effect.TintColor = behavior.TintColor;
        }

        protected override void OnAttached()
        {
            _effect = new ColorChangeShaderEffect
            {
                TintColor = TintColor
            };

            AssociatedObject.Effect = _effect;
        }

        protected override void OnDetaching()
        {
            AssociatedObject.Effect = null;
        }
    }
}
