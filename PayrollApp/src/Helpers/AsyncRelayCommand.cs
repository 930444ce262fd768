using System;
using System.Threading.Tasks;
using System.Windows.Input;

namespace PayrollApp.Helpers
{
    /// <summary>
    /// ICommand implementation for async operations.
    /// Prevents re-entrancy (double-click guards) while an execution is in progress.
    /// </summary>
    public class AsyncRelayCommand : ICommand
    {
        private readonly Func<Task> _execute;
        private readonly Func<bool> _canExecute;
        private bool _isRunning;

        /// <summary>
        /// execute is required; a null canExecute means the command is always enabled when idle.
        /// </summary>
        public AsyncRelayCommand(Func<Task> execute, Func<bool> canExecute = null)
        {
            _execute = execute ?? throw new ArgumentNullException(nameof(execute));
            _canExecute = canExecute;
        }

        public event EventHandler CanExecuteChanged
        {
            add => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        /// <summary>
        /// Returns false while a run is in progress, so bound buttons grey out until the task
        /// finishes.
        /// </summary>
        public bool CanExecute(object parameter) =>
            !_isRunning && (_canExecute == null || _canExecute());

        // 'async void' is acceptable here: this is the standard WPF pattern for ICommand implementations
        // where the command delegate returns Task but Execute must be async void.
        public async void Execute(object parameter)
        {
            // Guards against a second Execute call that arrives before the UI has re-queried
            // CanExecute.
            if (_isRunning) return;
            _isRunning = true;
            // Forces WPF to re-query CanExecute immediately rather than waiting for the next input
            // event.
            CommandManager.InvalidateRequerySuggested();
            try
            {
                await _execute();
            }
            finally
            {
                _isRunning = false;
                CommandManager.InvalidateRequerySuggested();
            }
        }
    }
}
