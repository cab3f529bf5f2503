/*
 * Wraps a package with a selection flag for list display.
 */
using Cannoli.v5_0.Base.ViewModels.Dynamic;
using HexagonUpdater.Models;

namespace Updater.WPF.Views.AssociatedUpdatesWindow
{
    public class AppPackageSelectable : DynamicViewModelBase
    {
        public AppPackage AppPackage { get; set; }

        public bool IsSelected
        {
            get => Get<bool>();
            set
            {
                // Every assignment broadcasts "EvaluateUpdateButton" after storing the flag, so
                // listeners re-check the update button.
                Set(value);
                Mediator.NotifyColleagues("EvaluateUpdateButton", true);
            }
        }
    }
}
