/*
 * Keeps the symbol file and the ETS application file of the last run for each user. The single
 * shared instance is wrapped by Synchronized, and both paths start as empty strings until they are
 * set and saved.
 */
using System.Configuration;

namespace altenix.Properties
{
    /// <summary>
    /// the files of the last run, kept per user
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        private static Settings defaultInstance = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("")]
        public string symbolInputFile
        {
            get { return (string)this["symbolInputFile"]; }
            set { this["symbolInputFile"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("")]
        public string etsAppFile
        {
            get { return (string)this["etsAppFile"]; }
            set { this["etsAppFile"] = value; }
        }
    }
}
