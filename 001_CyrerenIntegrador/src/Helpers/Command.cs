/*
 * ICommand implementations that let WPF bindings invoke view-model delegates. Command wraps a
 * parameterless action with an optional availability check and ignores the command parameter.
 * Command<T> passes the parameter to its action after casting it to T.
 */
using System;
using System.Windows.Input;

namespace Cyreren.Integrador.Helpers
{
    public class Command : ICommand
    {
        #region Public Events
        public event EventHandler CanExecuteChanged;
        #endregion

        #region Private Properties
        private Action _TargetExecuteMethod;
        private Func<bool> _TargetCanExecuteMethod;
        #endregion

        #region Constructor
        public Command(Action executeMethod)
        {
            _TargetExecuteMethod = executeMethod;
        }

        public Command(Action executeMethod, Func<bool> canExecuteMethod)
        {
            _TargetExecuteMethod = executeMethod;
            _TargetCanExecuteMethod = canExecuteMethod;
        }
        #endregion

        #region Public Getters
        /// <summary>
        /// The availability check wins when present, even if no action was given. Without it, the
        /// command is available exactly when an action exists.
        /// </summary>
        public bool CanExecute(object parameter)
        {
            if (_TargetCanExecuteMethod != null)
            {
                return _TargetCanExecuteMethod();
            }

            if (_TargetExecuteMethod != null)
            {
                return true;
            }

            return false;
        }

        public void Execute(object parameter)
        {
            if (_TargetExecuteMethod != null)
                _TargetExecuteMethod();
        }
        #endregion
    }

    /// <summary>
    /// ICommand whose execute delegate receives the command parameter as T.
    /// </summary>
    public class Command<T> : ICommand
    {
        public event EventHandler CanExecuteChanged;

        private readonly Action<T> _TargetExecuteMethod;

        public Command(Action<T> executeMethod)
        {
            _TargetExecuteMethod = executeMethod;
        }

        public bool CanExecute(object parameter)
        {
            return _TargetExecuteMethod != null;
        }

        public void Execute(object parameter)
        {
            // The cast throws if the parameter is not a T, and a null parameter cannot be cast to
            // a value-type T. A null action makes this a no-op.
            _TargetExecuteMethod?.Invoke((T)parameter);
        }
    }
}
