using Cannoli.v5_0.Interfaces;

namespace Cannoli.v5_0.Logging
{
    /// <summary>
    /// Logger that discards everything.
    /// </summary>
    public class DummyLogger : ILogger
    {
    }
}
