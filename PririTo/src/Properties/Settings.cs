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
        /// Mono's settings provider writes a setting that still holds its default value, or that
        /// was never read, as an empty value, which reads back as "" (a date as DateTime.MinValue)
        /// after a restart. Each setting is therefore read and its default set as a value of its
        /// own before the settings are saved.
        /// </summary>
        private void Settings_SettingsSaving(object sender, CancelEventArgs e)
        {
            foreach (SettingsProperty property in Properties)
            {
                var value = this[property.Name];
                if (PropertyValues[property.Name].UsingDefaultValue)
                    this[property.Name] = value;
            }
        }
    }
}
