/*
 * Wraps an asynchronous delegate as an ICommand that refuses to start again while an earlier run
 * is still awaiting, and passes failures from the ICommand path to an error handler.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Input;

/// <summary>
/// Summary description for AsyncCommand
/// </summary>
public class AsyncCommand<T> : IAsyncCommand<T>, ICommand
{
    bool _isExecuting;
    readonly Func<T, Task> _execute;
    readonly Func<T, bool> _canExecute;
    readonly IErrorHandler _errorHandler;
    public event EventHandler CanExecuteChanged;
    public AsyncCommand(Func<T, Task> execute, Func<T, bool> canExecute, IErrorHandler errorHandler)
    {
        _execute = execute;
        _canExecute = canExecute;
        _errorHandler = errorHandler;
    }

    public AsyncCommand(Func<T, Task> execute, IErrorHandler errorHandler)
    {
        _execute = execute;
        _errorHandler = errorHandler;
    }

    public bool CanExecute(T parameter)
    {
        // The two-argument constructor leaves _canExecute null, which counts as true here; while
        // _isExecuting is set, this returns false whatever the delegate says.
        return !_isExecuting && (_canExecute?.Invoke(parameter) ?? true);
    }

    public async Task ExecuteAsync(T parameter)
    {
        if (CanExecute(parameter))
            try
            {
                _isExecuting = true;
                // An exception from _execute passes through the finally block and out of
                // ExecuteAsync, so RaiseCanExecuteChanged below is skipped.
                await _execute(parameter);
            }
            finally
            {
                _isExecuting = false;
            }

        RaiseCanExecuteChanged();
    }

    public void RaiseCanExecuteChanged()
    {
        CanExecuteChanged?.Invoke(this, EventArgs.Empty);
    }

    bool ICommand.CanExecute(object parameter)
    {
        // The cast throws when the parameter is not a T, or when it is null and T is a value type.
        return CanExecute((T)parameter);
    }

    void ICommand.Execute(object parameter)
    {
        // This call is not awaited; FireAndForgetSafeAsync catches whatever ExecuteAsync throws
        // and hands it to _errorHandler, if there is one.
        ExecuteAsync((T)parameter).FireAndForgetSafeAsync(_errorHandler);
    }
}
