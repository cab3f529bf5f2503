using System;

namespace Cannoli.v5_0.Interfaces
{
    /// <summary>
    /// Runs work on the UI thread.
    /// </summary>
    public interface IDispatcherHelper
    {
        void Invoke(Action i_Action);
    }
}
