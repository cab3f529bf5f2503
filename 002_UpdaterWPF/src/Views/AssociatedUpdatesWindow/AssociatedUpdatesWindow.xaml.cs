using System;
using System.Windows;
using System.Windows.Controls;
using Cannoli.v5_0.Base.Views;

namespace Updater.WPF.Views.AssociatedUpdatesWindow
{
    /// <summary>
    /// Interaction logic for AssociatedUpdatesWindow.xaml
    /// </summary>
    public partial class AssociatedUpdatesWindow : WindowViewBase
    {
        /// <summary>
        /// Passes false to the WindowViewBase constructor.
        /// </summary>
        public AssociatedUpdatesWindow():base(false)
        {
            InitializeComponent();
        }

        /// <summary>
        /// We keep the window centered on its previous position when its size changes
        /// </summary>
        /// <param name="sizeInfo"></param>
        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);

            if (sizeInfo.HeightChanged)
            {
                Top += (sizeInfo.PreviousSize.Height - sizeInfo.NewSize.Height) / 2;
            }
            if (sizeInfo.WidthChanged)
            {
                Left += (sizeInfo.PreviousSize.Width - sizeInfo.NewSize.Width) / 2;
            }
        }

        /// <summary>
        /// Tells WindowViewBase which view model type to create.
        /// </summary>
        public override Type GetViewModelType() => typeof(AssociatedUpdatesWindowViewModel);
    }
}
