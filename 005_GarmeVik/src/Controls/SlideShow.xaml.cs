/*
 * A user control that cycles through a sequence of SlideShowItem and exposes the shown one as
 * CurrentItem for its markup to bind. A DispatcherTimer started in the constructor calls GoForward
 * every Timer milliseconds, and each step restarts the timer, so a manual step gets a full
 * interval before the next automatic one. Replacing SlideShowItems goes back to the first item,
 * and every dependency property change is also reported through the control's own PropertyChanged.
 * Navigation wraps at both ends and finds the current item's position in a fresh array of the
 * items.
 */
using GarmeVik.Models;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace GarmeVik.Controls;

/// <summary>
/// Interaction logic for SlideShow.xaml
/// </summary>
public partial class SlideShow : UserControl, INotifyPropertyChanged
{
    public SlideShow()
    {
        InitializeComponent();
        // Uses the Timer value, 10000 ms by default; the getter skips updating the interval here
        // because _timer is still null.
        _timer = new(TimeSpan.FromMilliseconds(Timer), DispatcherPriority.Normal, Timer_Tick, Dispatcher); 
        _timer.Start();
    }
    private void Timer_Tick(object sender, EventArgs e)
    {
        GoForward(sender, new RoutedEventArgs());   
    }
    public static readonly DependencyProperty SlideShowItemsProperty =
        DependencyProperty.Register("SlideShowItems", typeof(IEnumerable<SlideShowItem>), typeof(SlideShow), new PropertyMetadata(Array.Empty<SlideShowItem>(), DPChanged));
    private static void DPChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is not SlideShow mySlideShow)
            return;
        // Raises PropertyChanged with the dependency property's name, for example "Timer", for
        // listeners that use INotifyPropertyChanged.
        mySlideShow.OnPropertyChanged(e.Property.Name);
        if (e.Property == SlideShowItemsProperty)
            mySlideShow.OnSlideShowItemsChanged();
    }

    [Bindable(true)]
    public IEnumerable<SlideShowItem> SlideShowItems
    {
        get => GetValue(SlideShowItemsProperty) as IEnumerable<SlideShowItem>;
        set => SetValue(SlideShowItemsProperty, value);
    }

    public static readonly DependencyProperty TimerProperty =
        DependencyProperty.Register("Timer", typeof(int), typeof(SlideShow), new PropertyMetadata(10000, DPChanged));

    [Bindable(true)]
    public int Timer
    {
        get 
        {
            int retVal = (int)GetValue(TimerProperty);
            // A binding sets the dependency property directly and skips the CLR setter, so reading
            // this getter is what applies such a value to the running timer.
            if (_timer != null)
                _timer.Interval = TimeSpan.FromMilliseconds(retVal);
            return retVal;
        }
        set 
        {
            SetValue(TimerProperty, value);
            _timer.Interval = TimeSpan.FromMilliseconds(value);
        }
    }
    private SlideShowItem _currentItem;
    public SlideShowItem CurrentItem
    {
        get => _currentItem;
        set => SetField(ref _currentItem, value);
    }
    private int _currentIndex;
    private readonly DispatcherTimer _timer;
    private void OnSlideShowItemsChanged()
    {
        // Any() on null gives null, and ?? false treats a missing sequence like an empty one.
        if (SlideShowItems?.Any() ?? false)
        {
            _currentIndex = 0; 
            CurrentItem = SlideShowItems.ElementAt(0);
        }
        else
        {   
            CurrentItem = null;   
            DisplayImage1.Source = null;
        }
    }

    public static readonly DependencyProperty TitleVisibleProperty = DependencyProperty.Register(
        "TitleVisible", typeof(Visibility), typeof(SlideShow), new PropertyMetadata(Visibility.Collapsed, DPChanged));

    [Bindable(true)]
    public Visibility TitleVisible
    {
        get => (Visibility)GetValue(TitleVisibleProperty);
        set => SetValue(TitleVisibleProperty, value);
    }

    #region INotifyPropertyChanged
    public event PropertyChangedEventHandler PropertyChanged;
    private void OnPropertyChanged([CallerMemberName] string propertyName = null)
        => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

    private bool SetField<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
    {
        if (EqualityComparer<T>.Default.Equals(field, value)) return false;
        field = value;
        OnPropertyChanged(propertyName);
        return true;
    }
    #endregion

    private void GoBack(object sender, RoutedEventArgs e)
    {
        _timer.Stop();
        // Stop then Start restarts the interval from now.
        _timer.Start();
        var currentList = SlideShowItems?.ToArray();
        if (currentList == null || currentList.Length == 0)
            return;

        if (CurrentItem == null)
        {
            CurrentItem = currentList[0];
            return;
        }
        // With 3 items, the item at index 0 gives -1, which wraps to 2; an item no longer in the
        // list also gives -1 and jumps to the last item.
        var index = (Array.IndexOf(currentList, CurrentItem) - 1);
        _currentIndex = index < 0 ? currentList.Length - 1 : index;
        ShowItemAtCurrentIndex();
    }
    private void GoForward(object sender, RoutedEventArgs e)
    {
        _timer.Stop();
        _timer.Start();
        var currentList = SlideShowItems?.ToArray();
        if (currentList == null || currentList.Length == 0)
            return;

        if (CurrentItem == null)
        {
            // With no current item, the first one is shown without stepping.
            CurrentItem = currentList[0];
            return;
        }
        // With 3 items, index 2 gives (2+1)%3 = 0 and wraps to the start; an item no longer in the
        // list gives (-1+1)%3 = 0, the first item.
        _currentIndex = (Array.IndexOf(currentList, CurrentItem) + 1) % currentList.Length;
        ShowItemAtCurrentIndex();
    }
    private void ShowItemAtCurrentIndex()
    {
        // Checks the index against the live sequence, which may differ from the caller's array; an
        // out-of-range index leaves CurrentItem unchanged.
        if (SlideShowItems?.Count() > _currentIndex && _currentIndex >= 0)
            CurrentItem = SlideShowItems.ElementAt(_currentIndex);
    }
}
