using Cannoli.v5_0.Base.ViewModels.Simple;
using Cannoli.v5_0.Interfaces;

namespace Cannoli.v5_0.Base.ViewModels.Dynamic
{
    /// <summary>
    /// View-model base for views: a property bag with the process-wide mediator, and Load/UnLoad,
    /// which ViewBase and WindowViewBase call when their view is loaded and unloaded.
    /// </summary>
    public abstract class DynamicViewModelBase : SimpleViewModelBase
    {
        /// <summary>
        /// The one mediator of the process; the application registers this same instance in its
        /// container as IMediator, so injected, looked-up and inherited mediators all meet.
        /// </summary>
        public static IMediator Mediator { get; } = new Mediator();

        /// <summary>
        /// Called when the view showing this view model is loaded.
        /// </summary>
        public virtual void Load()
        {
        }

        /// <summary>
        /// Called when the view showing this view model is unloaded.
        /// </summary>
        public virtual void UnLoad()
        {
        }
    }
}
