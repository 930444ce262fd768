// Stands in for HandyControl's MessageBox (not served here). Own code written from the callers:
// the four-argument Show, handed on to WPF's MessageBox, returning the user's answer.
using System.Windows;

namespace HandyControl.Controls
{
    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
            => System.Windows.MessageBox.Show(messageBoxText, caption, button, icon);
    }
}
