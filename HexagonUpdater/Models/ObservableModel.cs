using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace HexagonUpdater.Models
{
    /// <summary>
    /// Raises PropertyChanged for the bound model classes.
    /// </summary>
    public abstract class ObservableModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void RaisePropertyChanged([CallerMemberName] string i_Name = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(i_Name));
        }
    }
}
