using System;
using System.IO;
using System.Linq.Expressions;
using System.Reflection;
using System.Xml;
using Cannoli.UniversalSettings.Interfaces;

namespace Cannoli.UniversalSettings
{
    /// <summary>
    /// One XmlSettingsProvider over the user's settings file of the running program, loaded on
    /// first use; every call holds one lock, so worker threads may call it too.
    /// </summary>
    public static class Settings
    {
        #region Fields

        private static readonly object _lock = new object();
        private static XmlSettingsProvider _provider;

        #endregion Fields

        #region Methods

        public static T Get<T>(string i_ElementName, T c_default = default(T))
        {
            lock (_lock)
            {
                return Provider.Get(ToKey(i_ElementName), c_default);
            }
        }

        /// <summary>
        /// The key is the name of the property in the expression.
        /// </summary>
        public static T Get<T>(Expression<Func<T>> i_Property, T c_default = default(T))
        {
            return Get(NameOf(i_Property), c_default);
        }

        public static T Get<T>(string i_Section, string i_ElementName, T c_default)
        {
            return Get(i_Section + "." + i_ElementName, c_default);
        }

        public static void Set<T>(string i_ElementName, T i_Value)
        {
            lock (_lock)
            {
                Provider.Set(ToKey(i_ElementName), i_Value);
            }
        }

        /// <summary>
        /// Stores the current value of the property under its name.
        /// </summary>
        public static void Set<T>(Expression<Func<T>> i_Property)
        {
            Set(NameOf(i_Property), i_Property.Compile()());
        }

        public static void Set<T>(string i_Section, string i_ElementName, T i_Value)
        {
            Set(i_Section + "." + i_ElementName, i_Value);
        }

        public static bool Remove(string i_Section, string i_ElementName)
        {
            lock (_lock)
            {
                return Provider.Remove(ToKey(i_Section + "." + i_ElementName));
            }
        }

        public static void Save()
        {
            lock (_lock)
            {
                Provider.Save();
            }
        }

        /// <summary>
        /// Created and loaded on first use; callers hold the lock. A damaged file is read line by
        /// line, so a start never fails on it.
        /// </summary>
        private static XmlSettingsProvider Provider
        {
            get
            {
                if (_provider == null)
                {
                    var program = Assembly.GetEntryAssembly()?.GetName().Name ?? "Cannoli";
                    var provider = new XmlSettingsProvider
                    {
                        Name = program,
                        LoadSafety = XmlSettingsProvider.LoadSafeties.SafeLoad,
                        Repository = new SettingsRepository
                        {
                            Scope = Scope.User,
                            FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Cannoli", program + ".xml")
                        }
                    };
                    provider.Load();
                    _provider = provider;
                }

                return _provider;
            }
        }

        /// <summary>
        /// Keys may be built from package identities; characters an element name cannot hold are
        /// encoded, so every key is a valid element name.
        /// </summary>
        private static string ToKey(string i_Name)
        {
            return XmlConvert.EncodeLocalName(i_Name);
        }

        private static string NameOf<T>(Expression<Func<T>> i_Property)
        {
            return ((MemberExpression)i_Property.Body).Member.Name;
        }

        #endregion Methods
    }
}
