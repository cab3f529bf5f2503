using Cannoli.v5_0.Base.Utilities;
using Cannoli.v5_0.Base.ViewModels.Dynamic;
using Cannoli.v5_0.Interfaces;

namespace Updater.WPF.Core
{
    /// <summary>
    /// Base of the updater's view models: the Cannoli property bag with the shared mediator and
    /// Load/UnLoad, plus the design-mode flag and the UI-thread helper a view model was given.
    /// </summary>
    public abstract class ViewModelBase : DynamicViewModelBase
    {
        /// <summary>
        /// Set by view models that take an IDispatcherHelper in their constructor.
        /// </summary>
        protected IDispatcherHelper _dispatcher;

        public bool IsInDesignMode => Designer.IsInDesignModeStatic;

        protected IDispatcherHelper Dispatcher => _dispatcher;
    }
}
