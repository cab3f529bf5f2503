namespace Cannoli.UniversalSettings.Interfaces
{
    /// <summary>
    /// Each setting is read and written by name through a typed API; Load and Save move the whole
    /// set to and from the repository.
    /// </summary>
    public interface ISettingsProvider
    {
        /// <summary>
        /// The name of this provider.
        /// </summary>
        string Name { get; set; }
        /// <summary>
        /// This is the repository object that actually reads and writes to the settings storage. The Repository is the access point to settings for all applications provided by a single ISettingsProvider.
        /// </summary>
        ISettingsRepository Repository { get; set; }
        /// <summary>
        /// Load all settings from the repository.
        /// </summary>
        void Load();
        /// <summary>
        /// Save all settings to the repository.
        /// </summary>
        void Save();
        /// <summary>
        /// Gets the value from the repository.
        /// </summary>
        /// <typeparam name="T">The type to get.</typeparam>
        /// <param name="i_ElementName">The element name to get.</param>
        /// <param name="i_Default">The default value of T.</param>
        /// <returns>If successful, the value assigned to the specified element name is returned, else, the default value is returned.</returns>
        T Get<T>(string i_ElementName, T i_Default = default(T));
        /// <summary>
        /// Sets the value in the repository.
        /// </summary>
        /// <typeparam name="T">The type of the value to set.</typeparam>
        /// <param name="i_ElementName">The name of the element to store the value to.</param>
        /// <param name="i_Value">The value to store.</param>
        void Set<T>(string i_ElementName, T i_Value);

        /// <summary>
        /// Returns whether or not the specified element name has a value.
        /// </summary>
        /// <param name="i_ElementName">The name of the element to look for.</param>
        /// <returns>Whether or not the element name exists.</returns>
        bool Contains(string i_ElementName);

        /// <summary>
        /// Removes the specified element name from the repository. If the element does not exist, no action is taken.
        /// </summary>
        /// <param name="i_ElementName">The name of the element to remove.</param>
        /// <returns>Whether or not the call completed.</returns>
        bool Remove(string i_ElementName);
    }
}
