/*
 * Sizes the attached panel to the width-to-height ratio given by AspectRatioWidth and
 * AspectRatioHeight. Changing either ratio part, or attaching, runs UpdateSize. That method sets
 * one side from IdealHeight or IdealWidth and derives the other side from the ratio. IdealWidth
 * and IdealHeight have no change callback, so changing them alone does not resize the panel until
 * a ratio part changes or the behavior attaches again. In the designer, the ratio callbacks do
 * nothing.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interactivity;

// ReSharper disable once CheckNamespace
namespace Hexagon.WPF.UXToolkit.Behaviors
{
    public class MaintainAspectRatioBehavior
        : Behavior<Panel>
    {
        public double AspectRatioWidth
        {
            get { return (double)GetValue(AspectRatioWidthProperty); }
            set { SetValue(AspectRatioWidthProperty, value); }
        }

        public static readonly DependencyProperty AspectRatioWidthProperty =
            DependencyProperty.Register("AspectRatioWidth", typeof(double), typeof(MaintainAspectRatioBehavior),
                new UIPropertyMetadata(SizeChanged));

        public double AspectRatioHeight
        {
            get { return (double)GetValue(AspectRatioHeightProperty); }
            set { SetValue(AspectRatioHeightProperty, value); }
        }

        public static readonly DependencyProperty AspectRatioHeightProperty =
            DependencyProperty.Register("AspectRatioHeight", typeof(double), typeof(MaintainAspectRatioBehavior),
                new UIPropertyMetadata(SizeChanged));

        private static void SizeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (DesignerProperties.GetIsInDesignMode(d)) return;
            if (d == null) return;
            (d as MaintainAspectRatioBehavior)?.UpdateSize();
        }

        /// <summary>
        /// Parts set in markup arrive before the panel does; the size is set once it is attached.
        /// </summary>
        protected override void OnAttached()
        {
            base.OnAttached();
            UpdateSize();
        }

        private void UpdateSize()
        {
            if (AssociatedObject == null) return;
            // If either part is zero, sizing is skipped, which keeps the division and the ratio
            // away from zero; the panel keeps its current size.
            if (AspectRatioHeight == 0 || AspectRatioWidth == 0) return;
            var aspectRatio = AspectRatioWidth / AspectRatioHeight;

            // For example, 16 by 9 gives about 1.78, so with IdealHeight 90 the panel becomes 90
            // high and 160 wide. 3 by 4 gives 0.75, so with IdealWidth 120 it becomes 120 wide and
            // 160 high. A ratio of exactly 1 takes the else branch and uses IdealWidth for both
            // sides.
            if (aspectRatio > 1)
            {
                AssociatedObject.Height = IdealHeight;
                AssociatedObject.Width = IdealHeight * aspectRatio;
            }
            else
            {
                AssociatedObject.Width = IdealWidth;
                AssociatedObject.Height = IdealWidth / aspectRatio;
            }
        }

        /// <summary>
        /// This is read only for ratios of 1 or less. Its default is 0, which would give the panel
        /// zero width and height.
        /// </summary>
        public double IdealWidth
        {
            get { return (double)GetValue(IdealWidthProperty); }
            set { SetValue(IdealWidthProperty, value); }
        }

        public static readonly DependencyProperty IdealWidthProperty =
            DependencyProperty.Register("IdealWidth", typeof(double), typeof(MaintainAspectRatioBehavior),
                new UIPropertyMetadata());

        /// <summary>
        /// This is read only for ratios above 1, and it also defaults to 0.
        /// </summary>
        public double IdealHeight
        {
            get { return (double)GetValue(IdealHeightProperty); }
            set { SetValue(IdealHeightProperty, value); }
        }

        public static readonly DependencyProperty IdealHeightProperty =
            DependencyProperty.Register("IdealHeight", typeof(double), typeof(MaintainAspectRatioBehavior),
                new UIPropertyMetadata());
    }
}
