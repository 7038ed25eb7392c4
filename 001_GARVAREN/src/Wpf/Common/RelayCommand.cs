/*
 * Adapts delegates to ICommand so a WPF control can bind to view-model actions. Each constructor
 * fills either the parameterless delegate pair or the object-parameter pair. CanExecute and
 * Execute consult the parameter pair first and fall back to the parameterless one.
 */
using System;
using System.Windows.Input;
namespace Wpf.Common
{
    /// <summary>
    /// An implementation of ICommand allowing a command to be bound to a WPF control
    /// </summary>
    public class RelayCommand : ICommand
    {
        private Action _TargetExecuteMethod;
        private Func<bool> _TargetCanExecuteMethod;

        public RelayCommand(Action executeMethod)
        {
            _TargetExecuteMethod = executeMethod;
        }

        private Action<object> _TargetMethodWithParams;
        private Func<object, bool> _TargetBoolWithParams;

        public RelayCommand(Action<object> executeMethod)
        {
            _TargetMethodWithParams = executeMethod;
        }

        public RelayCommand(Action executeMethod, Func<bool> canExecuteMethod)
        {
            _TargetExecuteMethod = executeMethod;
            _TargetCanExecuteMethod = canExecuteMethod;
        }

        public RelayCommand(Action<object> executeMethod, Func<object, bool> canExecuteMethod)
        {
            _TargetMethodWithParams = executeMethod;
            _TargetBoolWithParams = canExecuteMethod;
        }

        /// <summary>
        /// Raised only through RaiseCanExecuteChanged, so a bound control rechecks CanExecute only
        /// when the view model calls that method.
        /// </summary>
        public event EventHandler CanExecuteChanged;

        /// <summary>
        /// Use when executing logic in the view model to update the state of a command
        /// </summary>
        public void RaiseCanExecuteChanged()
        {
            if (this.CanExecuteChanged != null)
                CanExecuteChanged(this, EventArgs.Empty);
        }

        bool ICommand.CanExecute(object parameter)
        {
            if (_TargetBoolWithParams != null)
                return _TargetBoolWithParams(parameter);

            // With no can-execute delegate of either kind, the command is always enabled.
            return _TargetCanExecuteMethod == null ? true : _TargetCanExecuteMethod();
        }

        void ICommand.Execute(object parameter)
        {
            if (_TargetMethodWithParams != null)
                _TargetMethodWithParams(parameter);
            else
            {
                // A command built with a null execute delegate does nothing when invoked.
                if (_TargetExecuteMethod != null)
                    _TargetExecuteMethod();
            }
        }
    }
    
}
