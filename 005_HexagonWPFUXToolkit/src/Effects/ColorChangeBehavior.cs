/*
 * Tints the attached element through a ColorChangeShaderEffect. Attaching creates the effect, sets
 * it as the element's Effect and copies TintColor, EffectEnabled and RestoreOpacityAmount into it.
 * After that, OnChanged copies any change to those three again. The defaults are a white tint, the
 * effect enabled, and a restore amount of 1.0.
 */
using System.Windows;
using System.Windows.Interactivity;
using System.Windows.Media;

// ReSharper disable once CheckNamespace
namespace Hexagon.WPF.UXToolkit.Effects
{
    public class ColorChangeBehavior : Behavior<FrameworkElement>
    {
        /// <summary>
        /// This is null before attachment and after detaching, and OnChanged uses that to skip
        /// updates while there is no effect.
        /// </summary>
        private ColorChangeShaderEffect _effect;

        public static readonly DependencyProperty TintColorProperty = DependencyProperty.Register("TintColor",
            typeof(SolidColorBrush), typeof(ColorChangeBehavior),
            new UIPropertyMetadata(new SolidColorBrush(Colors.White), OnChanged));

        public SolidColorBrush TintColor
        {
            get { return (SolidColorBrush)GetValue(TintColorProperty); }
            set { SetValue(TintColorProperty, value); }
        }

        public static readonly DependencyProperty EffectEnabledProperty = DependencyProperty.Register(
            "EffectEnabled", typeof(bool), typeof(ColorChangeBehavior), new UIPropertyMetadata(true, OnChanged));

        public bool EffectEnabled
        {
            get { return (bool)GetValue(EffectEnabledProperty); }
            set { SetValue(EffectEnabledProperty, value); }
        }

        public static readonly DependencyProperty RestoreOpacityAmountProperty = DependencyProperty.Register(
            "RestoreOpacityAmount", typeof(double), typeof(ColorChangeBehavior), new UIPropertyMetadata(1.0, OnChanged));

        public double RestoreOpacityAmount
        {
            get { return (double)GetValue(RestoreOpacityAmountProperty); }
            set { SetValue(RestoreOpacityAmountProperty, value); }
        }

        protected override void OnAttached()
        {
            _effect = new ColorChangeShaderEffect();
            AssociatedObject.Effect = _effect;
            UpdateEffect();
        }

        protected override void OnDetaching()
        {
            // From here on, property changes no longer reach the effect, since OnChanged finds no
            // effect to update.
            _effect = null;
        }

        private static void OnChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var behavior = d as ColorChangeBehavior;
            if (behavior._effect == null) return;
            behavior.UpdateEffect();
        }

        private void UpdateEffect()
        {
            _effect.EffectEnabled = EffectEnabled;
            // Only the brush's Color is passed on; its Opacity and any transform play no part.
            _effect.TintColor = TintColor.Color;
            // The shader property is a float, so the double is narrowed here.
            _effect.RestoreOpacityAmount = (float)RestoreOpacityAmount;
        }
    }
}
