/*
 * Keeps a Border pill-shaped. After each size change, the corner radius becomes half the actual
 * height, and the left and right padding are set to that radius. For example, a height of 30 gives
 * radius 15 and side padding 15, with top and bottom padding kept.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace Hexagon.WPF.UXToolkit.Controls
{
    public class PillBorder : Border
    {
        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            if (sizeInfo == null) throw new ArgumentNullException(nameof(sizeInfo));

            base.OnRenderSizeChanged(sizeInfo);

            var radius = ActualHeight / 2;
            CornerRadius = new CornerRadius(radius);

            var padding = Padding;
            Padding = new Thickness(radius, padding.Top, radius, padding.Bottom);
        }
    }
}
