using System.Configuration;

namespace XML_Windows.Properties
{
    /// <summary>
    /// The program's user settings: sizing holds the window sizes as JSON (see sizingSettings).
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        [UserScopedSetting, DefaultSettingValue("")]
        public string sizing
        {
            get { return (string)this["sizing"]; }
            set { this["sizing"] = value; }
        }
    }
}
