namespace Updater.WPF.Mediator.EnumMessages
{
    /// <summary>
    /// Mediator messages about the main window.
    /// </summary>
    public enum WindowEvents
    {
        ShowMainWindow
    }
}
