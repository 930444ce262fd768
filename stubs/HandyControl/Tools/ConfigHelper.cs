// Stands in for HandyControl's ConfigHelper (not served here). Own code written from the callers:
// SetLang sets the UI language the program's resources are read in.
using System.Globalization;
using System.Threading;

namespace HandyControl.Tools
{
    public class ConfigHelper
    {
        public static ConfigHelper Instance { get; } = new ConfigHelper();

        public string Lang { get; private set; }

        public void SetLang(string lang)
        {
            Lang = lang;
            var culture = CultureInfo.GetCultureInfo(lang);
            CultureInfo.DefaultThreadCurrentUICulture = culture;
            Thread.CurrentThread.CurrentUICulture     = culture;
        }
    }
}
