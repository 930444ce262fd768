// Stands in for HandyControl's InfoElement (not served here). Own code written from the callers:
// the attached title shown as a label beside (or above) a box, as the default templates in Themes/Generic.xaml draw it.
using System.Windows;

namespace HandyControl.Controls
{
    public enum TitlePlacementType { Top, Left }

    public static class InfoElement
    {
        public static readonly DependencyProperty TitleProperty = DependencyProperty.RegisterAttached(
            "Title", typeof(string), typeof(InfoElement), new PropertyMetadata(null));

        public static readonly DependencyProperty TitlePlacementProperty = DependencyProperty.RegisterAttached(
            "TitlePlacement", typeof(TitlePlacementType), typeof(InfoElement), new PropertyMetadata(TitlePlacementType.Top));

        public static readonly DependencyProperty TitleWidthProperty = DependencyProperty.RegisterAttached(
            "TitleWidth", typeof(GridLength), typeof(InfoElement), new PropertyMetadata(GridLength.Auto));

        public static string GetTitle(DependencyObject d)                                => (string)d.GetValue(TitleProperty);
        public static void   SetTitle(DependencyObject d, string value)                  => d.SetValue(TitleProperty, value);
        public static TitlePlacementType GetTitlePlacement(DependencyObject d)           => (TitlePlacementType)d.GetValue(TitlePlacementProperty);
        public static void   SetTitlePlacement(DependencyObject d, TitlePlacementType v) => d.SetValue(TitlePlacementProperty, v);
        public static GridLength GetTitleWidth(DependencyObject d)                       => (GridLength)d.GetValue(TitleWidthProperty);
        public static void   SetTitleWidth(DependencyObject d, GridLength value)         => d.SetValue(TitleWidthProperty, value);
    }
}
