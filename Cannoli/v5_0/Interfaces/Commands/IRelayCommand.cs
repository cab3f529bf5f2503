using System.Windows.Input;

namespace Cannoli.v5_0.Interfaces.Commands
{
    public interface IRelayCommand : ICommand
    {
        /// <summary>
        /// Tells bound controls to query CanExecute again.
        /// </summary>
        void RaiseCanExecuteChanged();
    }

    public interface IRelayCommand<T> : IRelayCommand
    {
    }
}
