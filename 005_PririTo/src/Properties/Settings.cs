using System.ComponentModel;
using System.Configuration;

namespace PririTo.Properties
{
    internal sealed partial class Settings
    {
        public Settings()
        {
            SettingsSaving += Settings_SettingsSaving;
        }

        /// <summary>
        /// Mono's settings provider writes a setting that still holds its default value as an
        /// empty value, which reads back as "" after a restart. Each default is therefore set as
        /// a value of its own before the settings are saved.
        /// </summary>
        private void Settings_SettingsSaving(object sender, CancelEventArgs e)
        {
            foreach (SettingsPropertyValue value in PropertyValues)
            {
                if (value.UsingDefaultValue)
                    this[value.Name] = value.PropertyValue;
            }
        }
    }
}
