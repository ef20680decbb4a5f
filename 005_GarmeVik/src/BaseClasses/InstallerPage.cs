/*
 * A WPF page base for the installer that owns a BasePageViewModel and a BottomRowContent slot. The
 * generic InstallerPage<T> creates its T view model in its constructor and hands itself to it
 * through Page. It makes that view model the DataContext of both the page and whatever element
 * sits in BottomRowContent, so a button row reaches the same commands as the page. The non-generic
 * part adds NLog wrappers that log start, completion and failure, and disposing the page disposes
 * its view model.
 */
using System.Windows;
using System.Windows.Controls;
using NLog;


namespace GarmeVik.BaseClasses;

public class InstallerPage<T> : InstallerPage
    where T : BasePageViewModel, new()
{
    public new T ViewModel
    {
        // The cast holds because both the constructor and the setter store a T.
        get { return (T)base.ViewModel; }
        set { _viewModel = value; }
    }

    protected InstallerPage()
    {
        // This object initializer runs the view model's Page init, and with it OnPageLoaded, while
        // the page is still being constructed.
        var vm = new T() { Page = this };
        base.ViewModel = vm;
        DataContext = ViewModel;
        Loaded += OnLoaded;
    }

    private void OnLoaded(object s, RoutedEventArgs e)
    {
        // On load, the bottom-row element receives the view model again, in addition to the
        // assignment made in OnBottomRowContentChanged.
        if (this.BottomRowContent is FrameworkElement fe)
            fe.DataContext = ViewModel;
    }
}

public class InstallerPage : Page, ILoggable, IDisposable
{
    protected BasePageViewModel _viewModel;
    public InstallerPage()
    {
    }

    public BasePageViewModel ViewModel
    {
        get { return _viewModel; }
        protected init { _viewModel = value; }
    }

    public static readonly DependencyProperty BottomRowContentProperty = DependencyProperty.Register(
        nameof(BottomRowContent),
        typeof(object),
        typeof(InstallerPage),
        new PropertyMetadata(null, OnBottomRowContentChanged));

    public object BottomRowContent
    {
        get => GetValue(BottomRowContentProperty);
        set => SetValue(BottomRowContentProperty, value);
    }

    private static void OnBottomRowContentChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is InstallerPage page)
        {
            // Only FrameworkElement content gets a DataContext; plain objects such as strings are
            // left as they are.
            if (e.NewValue is FrameworkElement newContent)
                newContent.DataContext = page.ViewModel;
        }
    }

    /// <summary>
    /// A static logger shared by all pages and named after InstallerPage, since Page rules out
    /// inheriting Loggable.
    /// </summary>
    protected static readonly Logger Logger = LogManager.GetCurrentClassLogger();

    #region Logging
    /// <summary>
    /// Logs before and after awaiting func; on failure it logs the exception and rethrows it
    /// unchanged. The description defaults to the calling member's name.
    /// </summary>
    public async Task<T> LogFunctionAsync<T>(Func<Task<T>> func, [System.Runtime.CompilerServices.CallerMemberName] string actionDescription = "")
    {
        try
        {
            Logger.Info($"Starting: {actionDescription}");
            var retVal = await func();
            Logger.Info($"Completed: {actionDescription}");
            return retVal;
        }
        catch (Exception ex)
        {
            Logger.Error(ex, $"Error during: {actionDescription}");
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

    public void Dispose()
    {
        // Disposing the page passes through to the view model's Dispose.
        this.ViewModel.Dispose();
    }
    #endregion
}
