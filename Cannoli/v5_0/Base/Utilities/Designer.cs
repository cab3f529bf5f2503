using System;
using System.ComponentModel;
using System.Windows;

namespace Cannoli.v5_0.Base.Utilities
{
    public static class Designer
    {
        private static readonly Lazy<bool> _isInDesignMode = new Lazy<bool>(
            () => (bool)DesignerProperties.IsInDesignModeProperty.GetMetadata(typeof(DependencyObject)).DefaultValue);

        /// <summary>
        /// True when the code runs inside the XAML designer rather than the application.
        /// </summary>
        public static bool IsInDesignModeStatic => _isInDesignMode.Value;
    }
}
