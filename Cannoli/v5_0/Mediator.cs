using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Cannoli.v5_0.Interfaces;

namespace Cannoli.v5_0
{
    /// <summary>
    /// Publish/subscribe keyed by the message value: a notification reaches every callback that
    /// was registered under an equal key, on the notifying thread, in registration order.
    /// </summary>
    internal class Mediator : IMediator
    {
        private readonly Dictionary<object, List<Action<object>>> _callbacks = new Dictionary<object, List<Action<object>>>();

        public void Register<TMsg>(TMsg i_Message, Action<object> i_Callback)
        {
            lock (_callbacks)
            {
                if (!_callbacks.TryGetValue(i_Message, out var callbacks))
                {
                    _callbacks[i_Message] = callbacks = new List<Action<object>>();
                }
                callbacks.Add(i_Callback);
            }
        }

        public Task NotifyColleagues<TMsg>(TMsg i_Message, object i_Args)
        {
            Action<object>[] callbacks;

            // Callbacks run outside the lock, so they may register or notify in turn.
            lock (_callbacks)
            {
                if (!_callbacks.TryGetValue(i_Message, out var registered)) { return Task.CompletedTask; }
                callbacks = registered.ToArray();
            }

            foreach (var callback in callbacks) { callback(i_Args); }

            return Task.CompletedTask;
        }

        public void TriggerColleagues<TMsg>(TMsg i_Message) => NotifyColleagues(i_Message, null);
    }
}
