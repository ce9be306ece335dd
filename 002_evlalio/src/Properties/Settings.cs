namespace evlalio.Properties
{
  using System.ComponentModel;
  using System.Configuration;

  internal sealed partial class Settings
  {
    /// <summary>
    /// Takes the values of the userSettings section in evlalio.exe.config, which Mono's settings
    /// provider replaces with the defaults.
    /// </summary>
    protected override void OnSettingsLoaded(object sender, SettingsLoadedEventArgs e)
    {
      base.OnSettingsLoaded(sender, e);
      ClientSettingsSection section = ConfigurationManager.GetSection("userSettings/evlalio.Properties.Settings") as ClientSettingsSection;
      if (section == null) return;
      foreach (SettingElement setting in section.Settings)
      {
        TypeConverter converter = TypeDescriptor.GetConverter(this.Properties[setting.Name].PropertyType);
        this[setting.Name] = converter.ConvertFromInvariantString(setting.Value.ValueXml.InnerText);
      }
    }
  }
}
