/*
 * Contract for commands that run asynchronously with a typed parameter, extending ICommand.
 */
using System.Threading.Tasks;
using System.Windows.Input;

public interface IAsyncCommand<T> : ICommand 
{
    Task ExecuteAsync(T parameter);

    bool CanExecute(T parameter);
}
