using System;
using System.Windows.Input;
using Cannoli.v5_0.Interfaces.Commands;

namespace Cannoli.v5_0.Commands
{
    /// <summary>
    /// Command that runs an action; without a predicate it can always execute.
    /// </summary>
    public class RelayCommand : IRelayCommand
    {
        private readonly Action     _execute;
        private readonly Func<bool> _canExecute;

        public RelayCommand(Action i_Execute, Func<bool> i_CanExecute = null)
        {
            _execute    = i_Execute ?? throw new ArgumentNullException(nameof(i_Execute));
            _canExecute = i_CanExecute;
        }

        private EventHandler _canExecuteChanged;

        // As WPF's own commands do, it is also asked again whenever WPF suggests a re-query.
        public event EventHandler CanExecuteChanged
        {
            add { _canExecuteChanged += value; CommandManager.RequerySuggested += value; }
            remove { _canExecuteChanged -= value; CommandManager.RequerySuggested -= value; }
        }

        public bool CanExecute(object i_Parameter) => _canExecute == null || _canExecute();

        public void Execute(object i_Parameter) => _execute();

        public void RaiseCanExecuteChanged() => _canExecuteChanged?.Invoke(this, EventArgs.Empty);
    }

    /// <summary>
    /// Command whose parameter is cast to T before it reaches the action and the predicate.
    /// </summary>
    public class RelayCommand<T> : IRelayCommand<T>
    {
        private readonly Action<T>     _execute;
        private readonly Func<T, bool> _canExecute;

        public RelayCommand(Action<T> i_Execute, Func<T, bool> i_CanExecute = null)
        {
            _execute    = i_Execute ?? throw new ArgumentNullException(nameof(i_Execute));
            _canExecute = i_CanExecute;
        }

        private EventHandler _canExecuteChanged;

        // As WPF's own commands do, it is also asked again whenever WPF suggests a re-query.
        public event EventHandler CanExecuteChanged
        {
            add { _canExecuteChanged += value; CommandManager.RequerySuggested += value; }
            remove { _canExecuteChanged -= value; CommandManager.RequerySuggested -= value; }
        }

        public bool CanExecute(object i_Parameter) => _canExecute == null || _canExecute(Cast(i_Parameter));

        public void Execute(object i_Parameter) => _execute(Cast(i_Parameter));

        public void RaiseCanExecuteChanged() => _canExecuteChanged?.Invoke(this, EventArgs.Empty);

        // A null parameter becomes default(T), so value-type commands bound before their
        // parameter is available do not throw.
        private static T Cast(object i_Parameter) => i_Parameter == null ? default(T) : (T)i_Parameter;
    }
}
