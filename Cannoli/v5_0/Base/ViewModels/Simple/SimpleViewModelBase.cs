using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Cannoli.v5_0.Base.ViewModels.Simple
{
    /// <summary>
    /// Property bag keyed by property name: properties read and write through Get and Set, and
    /// every change raises PropertyChanged.
    /// </summary>
    public abstract class SimpleViewModelBase : INotifyPropertyChanged
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The value stored under the name, or default(T) when none (or none of type T) is stored.
        /// </summary>
        protected T Get<T>([CallerMemberName] string i_Name = null)
        {
            lock (_values)
            {
                return _values.TryGetValue(i_Name, out var value) && value is T typed ? typed : default(T);
            }
        }

        /// <summary>
        /// Stores the value and raises PropertyChanged. Returns false, and raises nothing, when the
        /// value equals the current one (an unset property counts as default(T)).
        /// </summary>
        protected bool Set<T>(T i_Value, [CallerMemberName] string i_Name = null)
        {
            lock (_values)
            {
                if (EqualityComparer<T>.Default.Equals(Get<T>(i_Name), i_Value)) { return false; }

                _values[i_Name] = i_Value;
            }

            RaisePropertyChanged(i_Name);

            return true;
        }

        protected void RaisePropertyChanged([CallerMemberName] string i_Name = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(i_Name));
        }
    }
}
