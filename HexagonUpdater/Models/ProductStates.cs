namespace HexagonUpdater.Models
{
    /// <summary>
    /// State of a package; each name is also a visual state "{Name}State" of the package tile.
    /// </summary>
    public enum ProductStates
    {
        NotInstalled,
        UpToDate,
        UpdateAvailable,
        /// <summary>
        /// A newer build exists, but only under a node that no key in the ring unlocks.
        /// </summary>
        PasswordRequired,
        Downloading,
        Scheduled_For_Install,
        Installing,
        Install_Failed,
        Uninstalling,
        Error,
        Failed
    }
}
