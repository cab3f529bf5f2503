using Cannoli.Services.MessageBox;

namespace Cannoli.Services
{
    /// <summary>
    /// The message-box service used application-wide.
    /// </summary>
    public static class CannoliMessageBox
    {
        public static MessageBoxService Service { get; set; } = new MessageBoxService();
    }
}
