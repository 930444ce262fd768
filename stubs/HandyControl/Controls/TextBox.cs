// Stands in for HandyControl's TextBox and ComboBox (not served here). Own code written from the callers:
// WPF's boxes with a template (Themes/Generic.xaml) that shows InfoElement.Title beside them.
using System.Windows;

namespace HandyControl.Controls
{
    public class TextBox : System.Windows.Controls.TextBox
    {
        static TextBox() => DefaultStyleKeyProperty.OverrideMetadata(typeof(TextBox), new FrameworkPropertyMetadata(typeof(TextBox)));
    }

    public class ComboBox : System.Windows.Controls.ComboBox
    {
        static ComboBox() => DefaultStyleKeyProperty.OverrideMetadata(typeof(ComboBox), new FrameworkPropertyMetadata(typeof(ComboBox)));
    }
}
