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
        obj.PropertyChanged += (sender, e) => CanExecuteChanged?.Invoke(sender, e);
    }
    public BaseCommand(TViewModel obj, Action<TParam> executeAction) 
    {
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
    private bool _canExecute(TParam parameter) => _canExecuteAction(parameter);
    private void _execute(TParam parameter) => _executeAction(parameter);

    public bool CanExecute(object parameter)
    {
        return _canExecute((TParam)parameter);
    }

    public void Execute(object parameter)
    {
        _execute((TParam)parameter);
    }
}
