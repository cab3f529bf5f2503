using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace HexagonUpdater.Models.Converters
{
    /// <summary>
    /// Turns a package icon into a brush: values[0] is the icon as path geometry markup, values[1]
    /// the identity, which picks the colour. Without a usable icon the brush is a plain tile.
    /// </summary>
    public class StringToDrawingBrushMultiConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            var identity = values.Length > 1 ? values[1] as string ?? string.Empty : string.Empty;
            var hue = 0;
            foreach (var c in identity)
            {
                hue = (hue * 31 + c) % 360;
            }

            var brush = new SolidColorBrush(FromHue(hue));
            var tile = new GeometryDrawing(brush, null, new RectangleGeometry(new Rect(0, 0, 96, 96), 12, 12));
            var drawing = new DrawingGroup();
            drawing.Children.Add(tile);

            if (values.Length > 0 && values[0] is string icon && icon.IsNotNullOrEmpty())
            {
                try
                {
                    var geometry = Geometry.Parse(icon);
                    drawing.Children.Add(new GeometryDrawing(Brushes.White, null, geometry));
                }
                catch (FormatException)
                {
                    // not path markup: the plain tile stays
                }
            }

            return new DrawingBrush(drawing) { Stretch = Stretch.Uniform };
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }

        private static Color FromHue(int i_Hue)
        {
            // Fixed saturation and lightness; the sector of the hue decides the mix.
            double h = i_Hue / 60.0, x = 1 - Math.Abs(h % 2 - 1);
            double r = 0, g = 0, b = 0;
            switch ((int)h)
            {
                case 0: r = 1; g = x; break;
                case 1: r = x; g = 1; break;
                case 2: g = 1; b = x; break;
                case 3: g = x; b = 1; break;
                case 4: r = x; b = 1; break;
                default: r = 1; b = x; break;
            }

            return Color.FromRgb((byte)(60 + r * 140), (byte)(60 + g * 140), (byte)(60 + b * 140));
        }
    }
}
