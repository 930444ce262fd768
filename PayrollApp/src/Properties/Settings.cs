using System.Configuration;

namespace PayrollApp.Properties
{
    /// <summary>
    /// The saved database location (user scope). Empty values fall back to the defaults that
    /// ConnectionFactory supplies.
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        [UserScopedSetting, DefaultSettingValue("")]
        public string Server   { get => (string)this[nameof(Server)];   set => this[nameof(Server)]   = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string Port     { get => (string)this[nameof(Port)];     set => this[nameof(Port)]     = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string Database { get => (string)this[nameof(Database)]; set => this[nameof(Database)] = value; }

        // Where ActivatePage sends a licence key; points at this machine unless changed.
        [UserScopedSetting, DefaultSettingValue("http://localhost:5080/activate")]
        public string LicenseServerUrl { get => (string)this[nameof(LicenseServerUrl)]; set => this[nameof(LicenseServerUrl)] = value; }

        // The folder that holds PayrollApp.xml and PayrollApp.exe for the update check; points at this machine unless changed.
        [UserScopedSetting, DefaultSettingValue("http://localhost:5081/")]
        public string UpdateUrl        { get => (string)this[nameof(UpdateUrl)];        set => this[nameof(UpdateUrl)]        = value; }
    }
}
