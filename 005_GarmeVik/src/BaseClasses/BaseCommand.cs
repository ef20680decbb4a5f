/*
 * An ICommand that forwards CanExecute and Execute to delegates, casting WPF's untyped parameter
 * to TParam. Each PropertyChanged on the supplied view model raises CanExecuteChanged, so bound
 * controls re-check enablement after any property change. CanExecuteHasChanged lets callers raise
 * the event themselves.
 */
using System.ComponentModel;
using System.Windows.Input;

namespace GarmeVik.BaseClasses;

public class BaseCommand<TViewModel, TParam> : ICommand
    where TViewModel : class, INotifyPropertyChanged
{
    public BaseCommand(TViewModel obj, Func<TParam, bool> canExecuteAction, Action<TParam> executeAction)
    {
        _canExecuteAction = canExecuteAction;
        _executeAction = executeAction;
        // The view model's event keeps a reference to this command for as long as the view model
        // lives, and nothing unsubscribes it.
        obj.PropertyChanged += (sender, e) => CanExecuteChanged?.Invoke(sender, e);
    }
    public BaseCommand(TViewModel obj, Action<TParam> executeAction) 
    {
        // Without a predicate, the command is always enabled.
        _canExecuteAction = (e) => true;
        _executeAction = executeAction;
        obj.PropertyChanged += (sender, e) => CanExecuteChanged?.Invoke(sender, e);
    }
    public event EventHandler CanExecuteChanged;

    public void CanExecuteHasChanged(object sender, EventArgs e)
    {
        CanExecuteChanged?.Invoke(sender, e);
    }
    private readonly Func<TParam, bool> _canExecuteAction;
    private readonly Action<TParam> _executeAction;

    public bool CanExecute(object parameter)
    {
        // A parameter that isn't a TParam throws InvalidCastException, and null throws when TParam
        // is a non-nullable value type.
        return _canExecuteAction((TParam)parameter);
    }

    public void Execute(object parameter)
    {
        _executeAction((TParam)parameter);
    }
}
