using System;
using System.Threading.Tasks;

namespace Cannoli.v5_0.Interfaces
{
    /// <summary>
    /// Message hub between view models and services; one instance is shared by the whole process
    /// (DynamicViewModelBase.Mediator, registered in the container as IMediator).
    /// </summary>
    public interface IMediator
    {
        void Register<TMsg>(TMsg i_Message, Action<object> i_Callback);

        Task NotifyColleagues<TMsg>(TMsg i_Message, object i_Args);

        /// <summary>
        /// Notifies without arguments: callbacks receive null.
        /// </summary>
        void TriggerColleagues<TMsg>(TMsg i_Message);
    }
}
