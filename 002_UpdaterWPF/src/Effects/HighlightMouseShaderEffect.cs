/*
 * Wraps a mouse-highlight pixel shader loaded from the application's resources. The static
 * constructor registers the sampler input and four dependency properties. Each property is tied by
 * PixelShaderConstantCallback to a shader constant register: Center 0, HighlightColor 1, Radius 2,
 * Brightness 3. Every instance shares one static PixelShader and pushes all of its values to the
 * registers when it is constructed.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;

namespace Updater.WPF.Effects
{
    public class HighlightMouseShaderEffect : ShaderEffect
    {
        public static readonly DependencyProperty InputProperty;

        public static readonly DependencyProperty CenterProperty;

        public static readonly DependencyProperty HighlightColorProperty;

        public static readonly DependencyProperty RadiusProperty;

        public static readonly DependencyProperty BrightnessProperty;

        /// <summary>
        /// One program object serves all instances; its source is set at the end of the static
        /// constructor.
        /// </summary>
        private static PixelShader _pixelShader = new PixelShader();

        static HighlightMouseShaderEffect()
        {
            // Sampler register 0 is the texture the shader reads as its input.
            InputProperty = RegisterPixelShaderSamplerProperty("Input",
                typeof(HighlightMouseShaderEffect), 0);

            // The default (0.5, 0.5) is the middle of the element, in the fractional coordinates
            // that HighlightMouseBehavior sends.
            CenterProperty = DependencyProperty.Register(
                "CenterProperty", typeof(Point), typeof(HighlightMouseShaderEffect),
                new PropertyMetadata(new Point(0.5, 0.5),
                    PixelShaderConstantCallback(0)));

            HighlightColorProperty = DependencyProperty.Register(
                "HighlightColor", typeof(Color), typeof(HighlightMouseShaderEffect),
                new PropertyMetadata(Colors.Black,
                    PixelShaderConstantCallback(1)));

            // These register numbers must match the constants the compiled shader reads. Changing
            // one here without changing the shader sends the value to the wrong constant.
            RadiusProperty = DependencyProperty.Register(
                "Radius", typeof(double), typeof(HighlightMouseShaderEffect),
                new PropertyMetadata(0.0, PixelShaderConstantCallback(2)));

            BrightnessProperty = DependencyProperty.Register(
                "Brightness", typeof(double), typeof(HighlightMouseShaderEffect),
                new PropertyMetadata(1.0, PixelShaderConstantCallback(3)));

            _pixelShader.UriSource =
                new Uri("pack://application:,,,/Effects/HighlightMouseShader.ps");
        }

        public HighlightMouseShaderEffect()
        {
            PixelShader = _pixelShader;

            // Pushes the default values to the shader registers.
            UpdateShaderValue(InputProperty);
            UpdateShaderValue(CenterProperty);
            UpdateShaderValue(HighlightColorProperty);
            UpdateShaderValue(RadiusProperty);
            UpdateShaderValue(BrightnessProperty);
        }

        public Brush Input
        {
            get => (Brush) GetValue(InputProperty);
            set => SetValue(InputProperty, value);
        }

        public Point Center
        {
            get => (Point) GetValue(CenterProperty);
            set => SetValue(CenterProperty, value);
        }

        public Color HighlightColor
        {
            get => (Color) GetValue(HighlightColorProperty);
            set => SetValue(HighlightColorProperty, value);
        }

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
    }
}
