/// <summary>
/// Contract for an object whose main work runs on a background thread.
/// </summary>
public interface IBackgroundWorkerHelper
{
    void BackgroundWorker_MainWork_BackgroundThread();
}
