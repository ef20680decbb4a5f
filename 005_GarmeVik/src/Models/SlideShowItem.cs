/*
 * A bindable slide for SlideShow holding a name and an image. Each property raises PropertyChanged
 * only when an assignment changes its value, so views bound to an item update when it is edited in
 * place.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Media;

namespace GarmeVik.Models;

public class SlideShowItem : INotifyPropertyChanged
{
    #region INotifyPropertyChanged
    public event PropertyChangedEventHandler PropertyChanged;
    protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
          => this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

    protected bool SetField<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
    {
        // Strings compare by value, so assigning the same name again raises nothing.
        if (EqualityComparer<T>.Default.Equals(field, value)) return false;
        field = value;
        this.OnPropertyChanged(propertyName);
        return true;
    }
    private string _itemName;
    public string ItemName
    {
        get => _itemName;
        set => SetField(ref _itemName, value);
    }

    /// <summary>
    /// The image is held as given and raises PropertyChanged when a different ImageSource is
    /// assigned.
    /// </summary>
    private ImageSource _image;
    public ImageSource Image
    {
        get => _image;
        set => SetField(ref _image, value);
    }
    #endregion
}
