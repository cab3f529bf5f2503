namespace Cannoli.UniversalSettings.Interfaces
{
    /// <summary>
    /// The level a repository's settings apply to.
    /// </summary>
    public enum Scope
    {
        Family,
        Machine,
        User,
    }

    public interface ISettingsRepository
    {
        /// <summary>
        /// The scope of the settings held by this repository.
        /// </summary>
        Scope Scope { get; set; }
        /// <summary>
        /// The path of the file the settings are stored in.
        /// </summary>
        string FileName { get; set; }
    }
}
