/*
 * Base view model for installer pages. It provides Next, Previous and Cancel commands, plus the
 * button visibility and cancel text that a page's button row binds to. Each command wraps a
 * virtual predicate and action pair: the predicate also requires Moving to be false, and the
 * action holds Moving true while the override runs, so the PropertyChanged-driven requery disables
 * every button during a step. Next and Cancel stay disabled until a subclass overrides their
 * predicates, while Previous follows the page's navigation back stack.
 */
using System.ComponentModel;
using System.Windows;

namespace GarmeVik.BaseClasses;

public abstract class BasePageViewModel : BaseViewModel
{
    private readonly InstallerPage _page;
    /// <summary>
    /// Default button state: only Close is visible, and Next, Previous and Cancel stay collapsed
    /// until a subclass changes them.
    /// </summary>
    protected string _cancelText = "Cancel";
    protected Visibility _nextVisible = Visibility.Collapsed;
    protected Visibility _previousVisible = Visibility.Collapsed;
    protected Visibility _closeVisibility = Visibility.Visible;
    protected Visibility _cancelVisible = Visibility.Collapsed;
    public string Title { get; init; }
    public string SubTitle { get; init; }
    public InstallerPage Page 
    {
        get => _page;
        init 
        {
            SetField(ref _page, value);
            // InstallerPage<T> sets Page in its own constructor, so this override runs before any
            // derived page has called InitializeComponent.
            OnPageLoaded(value);
        }
    }
    public virtual void OnClosing(CancelEventArgs e)
    { 
    }

    public Visibility CloseVisibility
    {
        get => _closeVisibility;
        set => SetField(ref _closeVisibility, value);
    }

    protected virtual void OnPageLoaded(InstallerPage page) 
    {
    }
    /// <summary>
    /// Each read builds a new command object, which subscribes to PropertyChanged again.
    /// </summary>
    public BaseCommand<BasePageViewModel, object> NextCommand => new(this, _intCanNextExecute, _intExecuteNext);
    protected virtual bool CanNextExecute(object parameter) => false;

    private bool _moving;
    public bool Moving
    {
        get => _moving;
        set => SetField(ref _moving, value);
    }
    private bool _intCanNextExecute(object parameter) => !Moving && CanNextExecute(parameter);
    private void _intExecuteNext(object parameter)
    {
        // Setting Moving raises PropertyChanged, so all three commands report disabled until the
        // finally block clears it, even if the override throws.
        Moving = true;
        try
        {
            ExecuteNext(parameter);
        }
        finally
        {
            Moving = false;
        }
    }
    protected virtual void ExecuteNext(object parameter) { }
    public virtual Visibility NextVisible 
    {
        get => _nextVisible;
        set => SetField(ref _nextVisible, value);
    }


    public BaseCommand<BasePageViewModel, object> PreviousCommand => new(this, _intCanPreviousExecute, _intExecutePrevious);
    public string CancelText
    {
        get => _cancelText;
        set => SetField(ref _cancelText, value);
    }
    private bool _intCanPreviousExecute(object parameter) =>  !Moving && CanPreviousExecute(parameter);
    private void _intExecutePrevious(object parameter)
    {
        Moving = true;
        try
        {
            ExecutePrevious(parameter);
        }
        finally
        {
            Moving = false;
        }
    }
    protected virtual bool CanPreviousExecute(object parameter) 
    {
        // Without a NavigationService, Previous is disabled instead of throwing.
        return Page.NavigationService?.CanGoBack ?? false;
    }
    protected virtual void ExecutePrevious(object parameter) 
    {
        Page.NavigationService?.GoBack();
    }
    public virtual Visibility PreviousVisible 
    {
        get => _previousVisible;
        set => SetField(ref _previousVisible, value);
    }

    public BaseCommand<BasePageViewModel, object> CancelCommand => new(this, _intCanCancelExecute, _intExecuteCancel);
    private bool _intCanCancelExecute(object parameter) => !Moving && CanCancelExecute(parameter);
    private void _intExecuteCancel(object parameter)
    {
        Moving = true;
        try
        {
            ExecuteCancel(parameter);
        }
        finally
        {
            Moving = false;
        }
    }
    protected virtual bool CanCancelExecute(object parameter) => false;
    protected virtual void ExecuteCancel(object parameter) { }
    public virtual Visibility CancelVisible 
    {
        get => _cancelVisible;
        set => SetField(ref _cancelVisible, value);
    }
}
