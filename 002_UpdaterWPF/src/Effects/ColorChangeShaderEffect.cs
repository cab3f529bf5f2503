/*
 * Wraps a compiled pixel shader, loaded from the application's resources, and exposes its sampler
 * input and tint color as dependency properties. The static constructor registers both properties
 * and ties TintColor to shader constant register 0. All instances share one static PixelShader,
 * and each instance pushes its current values to the shader when it is built.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;

namespace Updater.WPF.Effects
{
    public class ColorChangeShaderEffect : ShaderEffect
    {
        public static readonly DependencyProperty InputProperty;
        public static readonly DependencyProperty TintColorProperty;

        /// <summary>
        /// One program object serves every instance, including copies produced through
        /// CreateInstanceCore.
        /// </summary>
        private static PixelShader _pixelShader = new PixelShader();

        static ColorChangeShaderEffect()
        {
            _pixelShader.UriSource =
                new Uri("pack://application:,,,/Effects/ColorChangeShader.ps");

            Type type = typeof(ColorChangeShaderEffect);

            InputProperty = RegisterPixelShaderSamplerProperty("Input", type, 0);

            TintColorProperty = DependencyProperty.Register("TintColor", typeof(Color), type,
                new PropertyMetadata(Colors.Black,
                    PixelShaderConstantCallback(0)));
        }

        public ColorChangeShaderEffect()
        {
            PixelShader = _pixelShader;

            // The constant callback only runs when a value changes, so without these calls the
            // defaults (Black for TintColor) would never reach the shader registers.
            UpdateShaderValue(InputProperty);
            UpdateShaderValue(TintColorProperty);
        }

        public new ColorChangeShaderEffect Clone()
        {
            return (ColorChangeShaderEffect) base.Clone();
        }

        public new ColorChangeShaderEffect CloneCurrentValue()
        {
            return (ColorChangeShaderEffect) base.CloneCurrentValue();
        }

        /// <summary>
        /// Freezable cloning asks for a blank instance here; assigning the shared shader makes the
        /// copy run the same program.
        /// </summary>
        protected override Freezable CreateInstanceCore()
        {
            return new ColorChangeShaderEffect
            {
                PixelShader = _pixelShader
            };
        }

        public Brush Input
        {
            get => (Brush) GetValue(InputProperty);
            set => SetValue(InputProperty, value);
        }

        public Color TintColor
        {
            get => (Color) GetValue(TintColorProperty);
            set => SetValue(TintColorProperty, value);
        }
    }
}
