/*
 * Base class that gives subclasses NLog logging. A static NLog Logger serves the start, complete
 * and error wrappers. Each instance also gets a Microsoft.Extensions.Logging LoggerFactory that
 * routes ILogger<T> output through one NLog provider shared by all instances. Each wrapper logs
 * around its delegate, then logs and rethrows on failure. Dispose releases only the instance's
 * factory.
 */
using Microsoft.Extensions.Logging;
using NLog;
using NLog.Extensions.Logging;

namespace GarmeVik.BaseClasses;

public abstract class Loggable : ILoggable, IDisposable
{
    protected static readonly Logger Logger = LogManager.GetCurrentClassLogger();
    /// <summary>
    /// Created once and added to every instance's factory, so ILogger&lt;T&gt; output feeds the
    /// same NLog LogFactory as Logger.
    /// </summary>
    private static NLogLoggerProvider _provider = new(new NLogProviderOptions(), Logger.Factory);
    protected LoggerFactory _loggerFactory;

    protected Loggable()
    {
        _loggerFactory = new LoggerFactory();
        _loggerFactory.AddProvider(_provider);
    }

    protected ILogger<T> GetILogger<T>()
        where T : Loggable 
            => _loggerFactory.CreateLogger<T>();

    #region Logging
    public async Task<T> LogFunctionAsync<T>(Func<Task<T>> func, [System.Runtime.CompilerServices.CallerMemberName] string actionDescription = "")
    {
        try
        {
            // For example, called from LoadAsync without a description, it logs "Starting:
            // LoadAsync", then "Completed: LoadAsync", or "Error during: LoadAsync" with the
            // exception.
            Logger.Info($"Starting: {actionDescription}");
            var retVal = await func();
            Logger.Info($"Completed: {actionDescription}");
            return retVal;
        }
        catch (Exception ex)
        {
            Logger.Error(ex, $"Error during: {actionDescription}");
            // `throw;` rethrows the original exception with its stack trace, so callers see the
            // same failure after it has been logged.
            throw;
        }
    }
    public T LogFunction<T>(Func<T> func, [System.Runtime.CompilerServices.CallerMemberName] string actionDescription = "")
    {
        try
        {
            Logger.Info($"Starting: {actionDescription}");
            var retVal = func();
            Logger.Info($"Completed: {actionDescription}");
            return retVal;
        }
        catch (Exception ex)
        {
            Logger.Error(ex, $"Error during: {actionDescription}");
            throw;
        }
    }
    public async Task LogActionAsync(Func<Task> action, [System.Runtime.CompilerServices.CallerMemberName] string actionDescription = "")
    {
        try
        {
            Logger.Info($"Starting: {actionDescription}");
            await action();
            Logger.Info($"Completed: {actionDescription}");
        }
        catch (Exception ex)
        {
            Logger.Error(ex, $"Error during: {actionDescription}");
            throw;
        }
    }
    public void LogAction(Action action, [System.Runtime.CompilerServices.CallerMemberName] string actionDescription = "")
    {
        try
        {
            Logger.Info($"Starting: {actionDescription}");
            action();
            Logger.Info($"Completed: {actionDescription}");
        }
        catch (Exception ex)
        {
            Logger.Error(ex, $"Error during: {actionDescription}");
            throw;
        }
    }
    #endregion

    public void Dispose()
    {
        _loggerFactory.Dispose();
    }
}
