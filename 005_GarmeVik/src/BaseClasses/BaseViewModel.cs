/*
 * Base for view models. It supplies PropertyChanged, using the caller's member name as the
 * property name, and setters that assign and notify only when the new value differs.
 */
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace GarmeVik.BaseClasses;

public abstract class BaseViewModel : Loggable, INotifyPropertyChanged
{
    public event PropertyChangedEventHandler PropertyChanged;
    protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null) =>
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

    protected bool SetField<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
    {
        // Equal values return false and raise nothing; for example, setting 5 over 5 changes
        // nothing.
        if (EqualityComparer<T>.Default.Equals(field, value)) return false;
        field = value;
        OnPropertyChanged(propertyName);
        return true;
    }
    protected bool SetObservableCollection<T>(ref ObservableCollection<T> field, ObservableCollection<T> value, [CallerMemberName] string propertyName = null)
    {
        // Any add, remove or reset in the collection raises PropertyChanged under the collection
        // property's name, so bindings to the property itself re-evaluate.
        NotifyCollectionChangedEventHandler handler = (sender, args) => ObservableChanged(propertyName);
        if (field != null)
            field.CollectionChanged -= handler;
        if (value != null)
        {
            value.CollectionChanged -= handler;
            value.CollectionChanged += handler;
        }
        return SetField(ref field, value, propertyName);
    }
    private void ObservableChanged(string propertyName) => OnPropertyChanged(propertyName);
}
