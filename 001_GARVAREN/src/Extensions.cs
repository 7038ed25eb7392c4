using System;
using System.Threading.Tasks;

/// <summary>
/// Extension methods for running tasks without awaiting them
/// </summary>
public static class Extensions
{
    /// <summary>
    /// Awaits the task and passes any exception to the given handler
    /// </summary>
    public static async void FireAndForgetSafeAsync(this Task task, IErrorHandler handler = null)
    {
        try
        {
            await task;
        }
        catch (Exception ex)
        {
            // With no handler given, the exception is swallowed and nothing is reported.
            handler?.HandleError(ex);
        }
    }
}
