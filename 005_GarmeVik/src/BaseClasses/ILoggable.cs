using System.Runtime.CompilerServices;

namespace GarmeVik.BaseClasses
{
    public interface ILoggable
    {
        public Task<T> LogFunctionAsync<T>(Func<Task<T>> func, [CallerMemberName] string actionDescription = "");
        public T LogFunction<T>(Func<T> func, [CallerMemberName] string actionDescription = "");
        public Task LogActionAsync(Func<Task> action, [CallerMemberName] string actionDescription = "");
        public void LogAction(Action action, [CallerMemberName] string actionDescription = "");
    }
}
