using System;

namespace Cannoli.UniversalSettings.Example
{
    /// <summary>
    /// Stores each name=value argument through Settings, as an int, a bool or else a string, and
    /// saves; with no arguments prints, typed, what an earlier run stored.
    /// </summary>
    internal static class Program
    {
        private static void Main(string[] i_Args)
        {
            if (i_Args.Length == 0)
            {
                foreach (var name in Settings.Get("Example", "Names", string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    var type = Settings.Get("Types", name, "String");
                    var value = type == "Int32" ? Settings.Get<int>(name)
                              : type == "Boolean" ? Settings.Get<bool>(name)
                              : (object)Settings.Get<string>(name);
                    Console.WriteLine($"{name} ({type}) = {value}");
                }
                return;
            }

            var names = Settings.Get("Example", "Names", string.Empty);
            foreach (var arg in i_Args)
            {
                var parts = arg.Split(new[] { '=' }, 2);
                if (parts.Length < 2)
                {
                    Console.WriteLine("usage: Cannoli.UniversalSettings.Example.exe [name=value ...]");
                    return;
                }

                if (int.TryParse(parts[1], out var number))
                    Store(parts[0], number);
                else if (bool.TryParse(parts[1], out var flag))
                    Store(parts[0], flag);
                else
                    Store(parts[0], parts[1]);

                if (!("," + names + ",").Contains("," + parts[0] + ","))
                    names += (names.Length > 0 ? "," : "") + parts[0];
            }

            Settings.Set("Example", "Names", names);
            Settings.Save();
        }

        /// <summary>
        /// Keeps the value's type beside it, so the next run reads it back as that type.
        /// </summary>
        private static void Store<T>(string i_Name, T i_Value)
        {
            Settings.Set(i_Name, i_Value);
            Settings.Set("Types", i_Name, typeof(T).Name);
        }
    }
}
