using Cannoli.UniversalSettings.Interfaces;

namespace Cannoli.UniversalSettings
{
    /// <summary>
    /// A settings file of a given scope.
    /// </summary>
    public class SettingsRepository : ISettingsRepository
    {
        public Scope Scope { get; set; }
        public string FileName { get; set; }
    }
}
