/*
 * Wraps a compiled pixel shader, loaded from the library's own assembly, as a WPF effect with a
 * tint colour and two numeric parameters. The static constructor binds each property to a shader
 * slot: Input to sampler 0, TintColor to constant register 0, Internal to register 1 and
 * RestoreOpacityAmount to register 2. EffectEnabled has no register of its own; its change
 * callback writes 1 or 0 into Internal. All instances share one PixelShader object. Each
 * constructor pushes the current property values, so the registers match before any property is
 * set.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;

namespace Hexagon.WPF.UXToolkit.Effects
{
    public class ColorChangeShaderEffect
        : ShaderEffect
    {
        /// <summary>
        /// Every instance shares this object, and its UriSource is set once, in the static
        /// constructor.
        /// </summary>
        private static PixelShader _pixelShader = new PixelShader();

        public static readonly DependencyProperty RestoreOpacityAmountProperty;
        /// <summary>
        /// The field initializer runs before the static constructor body. The default is false, so
        /// a new effect has Internal 0 until EffectEnabled is set to true.
        /// </summary>
        public static readonly DependencyProperty EffectEnabledProperty = DependencyProperty.Register("EffectEnabled", typeof(bool),
            typeof(ColorChangeShaderEffect), new UIPropertyMetadata(UpdateEnabled));
        public static readonly DependencyProperty InputProperty;
        public static readonly DependencyProperty TintColorProperty;
        public static readonly DependencyProperty InternalProperty;

        static ColorChangeShaderEffect()
        {
            _pixelShader.UriSource = new Uri(
                "pack://application:,,,/Hexagon.WPF.UXToolkit;component/Effects/ColorChangeShader.ps");

            var type = typeof(ColorChangeShaderEffect);

            InputProperty =
                RegisterPixelShaderSamplerProperty("Input", type, 0);
            TintColorProperty = DependencyProperty.Register("TintColor", typeof(Color), type,
                new PropertyMetadata(Colors.Black, PixelShaderConstantCallback(0)));
            InternalProperty = DependencyProperty.Register("Internal", typeof(float),
                type, new PropertyMetadata(0F, PixelShaderConstantCallback(1)));
            RestoreOpacityAmountProperty = DependencyProperty.Register("RestoreOpacityAmount",
                typeof(float), type, new PropertyMetadata(0F, PixelShaderConstantCallback(2)));
        }

        public float RestoreOpacityAmount
        {
            get { return (float)GetValue(RestoreOpacityAmountProperty); }
            set { SetValue(RestoreOpacityAmountProperty, value); }
        }

        public bool EffectEnabled
        {
            get { return (bool)GetValue(EffectEnabledProperty); }
            set { SetValue(EffectEnabledProperty, value); }
        }

        private static void UpdateEnabled(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is ColorChangeShaderEffect effect)) return;

            // For example, ColorChangeBehavior sets EffectEnabled to true, the value changes from
            // false, and Internal becomes 1, which is written to register 1.
            effect.Internal = (bool)e.NewValue ? 1 : 0;
        }

        public Brush Input
        {
            get => (Brush)GetValue(InputProperty);
            set => SetValue(InputProperty, value);
        }

        public Color TintColor
        {
            get => (Color)GetValue(TintColorProperty);
            set => SetValue(TintColorProperty, value);
        }

        public float Internal
        {
            get => (float)GetValue(InternalProperty);
            set => SetValue(InternalProperty, value);
        }

        public ColorChangeShaderEffect()
        {
            PixelShader = _pixelShader;

            UpdateShaderValue(InputProperty);
            UpdateShaderValue(TintColorProperty);
            UpdateShaderValue(InternalProperty);
            UpdateShaderValue(RestoreOpacityAmountProperty);
        }

        protected override Freezable CreateInstanceCore()
        {
            // Freezable copies, such as those made by Clone, start from this instance and share
            // the same shader.
            return new ColorChangeShaderEffect { PixelShader = _pixelShader };
        }
    }
}
