/*
 * Synchronous ICommand that runs a stored delegate with the command parameter and consults an
 * optional predicate before running. With no predicate the command is always enabled, and
 * enablement is re-queried through WPF's CommandManager.
 */
using System;
using System.Windows.Input;

namespace PayrollApp.Helpers
{
    public class RelayCommand : ICommand
    {
        private readonly Action<object> _execute;
        private readonly Func<object, bool> _canExecute;

        public RelayCommand(Action<object> execute, Func<object, bool> canExecute = null)
        {
            _execute    = execute ?? throw new ArgumentNullException(nameof(execute));
            _canExecute = canExecute;
        }

        /// <summary>
        /// Wraps parameterless delegates in lambdas that ignore the parameter; a null canExecute
        /// stays null, so CanExecute returns true.
        /// </summary>
        public RelayCommand(Action execute, Func<bool> canExecute = null)
            : this(_ => execute(), canExecute == null ? null : _ => canExecute()) { }

        public event EventHandler CanExecuteChanged
        {
            add    => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        public bool CanExecute(object parameter) => _canExecute == null || _canExecute(parameter);
        public void Execute(object parameter)    => _execute(parameter);
        /// <summary>
        /// Raises RequerySuggested for every bound command, not only this one.
        /// </summary>
        public void RaiseCanExecuteChanged()     => CommandManager.InvalidateRequerySuggested();
    }
}
