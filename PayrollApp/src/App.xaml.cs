using System.Windows;

namespace PayrollApp
{
    /// <summary>
    /// Holds the shared resources (HandyControl theme, converters) and starts MainWindow.
    /// </summary>
    public partial class App : Application
    {
    }
}
