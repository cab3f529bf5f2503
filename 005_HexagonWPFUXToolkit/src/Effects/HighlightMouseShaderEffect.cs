/*
 * Exposes a compiled pixel shader, loaded from the library's own assembly, as the WPF effect that
 * HighlightMouseBehavior drives. The static constructor maps Input to sampler register 0, and
 * Center, HighlightColor, Radius and Brightness to constant registers 0 to 3 in that order. Each
 * change to one of these properties is pushed into its register by the shader constant callback. A
 * single PixelShader object is shared by all instances.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;

namespace Hexagon.WPF.UXToolkit.Effects
{
    public class HighlightMouseShaderEffect
        : ShaderEffect
    {
        /// <summary>
        /// Its UriSource is assigned in the static constructor, after the properties are registered
        /// and before any instance exists.
        /// </summary>
        private static PixelShader _pixelShader = new PixelShader();
        public static readonly DependencyProperty InputProperty;
        public static readonly DependencyProperty CenterProperty;
        public static readonly DependencyProperty HighlightColorProperty;
        public static readonly DependencyProperty RadiusProperty;
        public static readonly DependencyProperty BrightnessProperty;

        static HighlightMouseShaderEffect()
        {
            InputProperty =
                RegisterPixelShaderSamplerProperty("Input", typeof(HighlightMouseShaderEffect), 0);

            // Center is a point in relative coordinates, where 0.5, 0.5 is the middle.
            // HighlightMouseBehavior fills it with the pointer position divided by the element's
            // size.
            CenterProperty =
                DependencyProperty.Register("CenterProperty", typeof(Point),
                    typeof(HighlightMouseShaderEffect),
                    new PropertyMetadata(new Point(0.5, 0.5), PixelShaderConstantCallback(0)));

            HighlightColorProperty =
                DependencyProperty.Register("HighlightColor", typeof(Color),
                    typeof(HighlightMouseShaderEffect),
                    new PropertyMetadata(Colors.Black, PixelShaderConstantCallback(1)));

            // Radius and Brightness are doubles here and are narrowed to float when written to
            // their shader registers.
            RadiusProperty = DependencyProperty.Register("Radius",
                typeof(double), typeof(HighlightMouseShaderEffect), new PropertyMetadata(0.0, PixelShaderConstantCallback(2)));

            // The default of 1.0 applies until a caller sets Brightness; HighlightMouseBehavior
            // sets it to 0 when the pointer leaves.
            BrightnessProperty = DependencyProperty.Register("Brightness",
                typeof(double), typeof(HighlightMouseShaderEffect), new PropertyMetadata(1.0, PixelShaderConstantCallback(3)));

            _pixelShader.UriSource = new Uri(
                "pack://application:,,,/Hexagon.WPF.UXToolkit;component/Effects/HighlightMouseShader.ps");
        }

        /// <summary>
        /// Pushes the default values to the shader registers.
        /// </summary>
        public HighlightMouseShaderEffect()
        {
            PixelShader = _pixelShader;

            UpdateShaderValue(InputProperty);
            UpdateShaderValue(CenterProperty);
            UpdateShaderValue(HighlightColorProperty);
            UpdateShaderValue(RadiusProperty);
            UpdateShaderValue(BrightnessProperty);
        }

        public Point Center
        {
            get => (Point)GetValue(CenterProperty);
            set => SetValue(CenterProperty, value);
        }

        public Color HighlightColor
        {
            get => (Color)GetValue(HighlightColorProperty);
            set => SetValue(HighlightColorProperty, value);
        }

        public double Radius
        {
            get => (double)GetValue(RadiusProperty);
            set => SetValue(RadiusProperty, value);
        }

        public double Brightness
        {
            get => (double)GetValue(BrightnessProperty);
            set => SetValue(BrightnessProperty, value);
        }
    }
}
