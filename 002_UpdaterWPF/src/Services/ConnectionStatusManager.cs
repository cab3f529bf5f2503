namespace Updater.WPF.Services
{
    /// <summary>
    /// Mediator message raised with a bool (connected or not) whenever the live connection changes.
    /// </summary>
    public static class ConnectionStatusManager
    {
        public const string ConnectionStatusUpdate = nameof(ConnectionStatusUpdate);
    }
}
