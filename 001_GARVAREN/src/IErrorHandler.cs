using System;

/// <summary>
/// Implementations receive exceptions nobody else caught, so HandleError itself should not throw.
/// </summary>
public interface IErrorHandler
{
    /// <summary>
    /// Global error handler for all unhandled exceptions.
    /// </summary>
    /// <param name="ex">The exception to handle.</param>
    void HandleError(Exception ex);
}
