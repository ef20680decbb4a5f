/*
 * Defines attached properties that any element can carry in XAML: a label string and two brushes
 * named for filled and unfilled text. Each has the static Get and Set pair that XAML
 * attached-property syntax needs. When unset, the defaults are an empty label, a white filled-text
 * brush and a black unfilled-text brush.
 */
using System.Windows;
using System.Windows.Media;

namespace GarmeVik.Controls
{
    public static class ProgressBarHelper
    {
        /// <summary>
        /// Registered with this static class as owner, so any DependencyObject can hold the value,
        /// not only progress bars.
        /// </summary>
        public static readonly DependencyProperty LabelProperty = DependencyProperty.RegisterAttached(
            "Label", typeof(string), typeof(ProgressBarHelper), new PropertyMetadata(string.Empty));

        public static string GetLabel(DependencyObject obj)
        {
            return (string)obj.GetValue(LabelProperty);
        }

        public static void SetLabel(DependencyObject obj, string value)
        {
            obj.SetValue(LabelProperty, value);
        }

        /// <summary>
        /// Brushes.White is frozen, so this default can be shared across threads and elements.
        /// </summary>
        public static readonly DependencyProperty FilledTextBrushProperty = DependencyProperty.RegisterAttached(
            "FilledTextBrush", typeof(Brush), typeof(ProgressBarHelper), new PropertyMetadata(Brushes.White));

        public static Brush GetFilledTextBrush(DependencyObject obj)
        {
            return (Brush)obj.GetValue(FilledTextBrushProperty);
        }

        public static void SetFilledTextBrush(DependencyObject obj, Brush value)
        {
            obj.SetValue(FilledTextBrushProperty, value);
        }

        public static readonly DependencyProperty UnfilledTextBrushProperty = DependencyProperty.RegisterAttached(
            "UnfilledTextBrush", typeof(Brush), typeof(ProgressBarHelper), new PropertyMetadata(Brushes.Black));

        public static Brush GetUnfilledTextBrush(DependencyObject obj)
        {
            return (Brush)obj.GetValue(UnfilledTextBrushProperty);
        }

        public static void SetUnfilledTextBrush(DependencyObject obj, Brush value)
        {
            obj.SetValue(UnfilledTextBrushProperty, value);
        }
    }
}
