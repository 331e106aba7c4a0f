namespace Bentley.DSProjectEditor.Properties
{

  [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0")]
  internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
  {

    private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

    public static Settings Default
    {
      get
      {
        return defaultInstance;
      }
    }

    [global::System.Configuration.UserScopedSettingAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public global::System.Collections.Specialized.StringCollection RecentList
    {
      get
      {
        return ((global::System.Collections.Specialized.StringCollection)(this["RecentList"]));
      }
      set
      {
        this["RecentList"] = value;
      }
    }

    [global::System.Configuration.UserScopedSettingAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public global::System.Collections.Specialized.StringCollection RecentListMasters
    {
      get
      {
        return ((global::System.Collections.Specialized.StringCollection)(this["RecentListMasters"]));
      }
      set
      {
        this["RecentListMasters"] = value;
      }
    }

    [global::System.Configuration.ApplicationScopedSettingAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Configuration.DefaultSettingValueAttribute("True")]
    public bool ValidateOnOpen
    {
      get
      {
        return ((bool)(this["ValidateOnOpen"]));
      }
    }

    [global::System.Configuration.UserScopedSettingAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Configuration.DefaultSettingValueAttribute("False")]
    public bool HideUsageByVersions
    {
      get
      {
        return ((bool)(this["HideUsageByVersions"]));
      }
      set
      {
        this["HideUsageByVersions"] = value;
      }
    }

    [global::System.Configuration.UserScopedSettingAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Configuration.DefaultSettingValueAttribute("False")]
    public bool ShowFilters
    {
      get
      {
        return ((bool)(this["ShowFilters"]));
      }
      set
      {
        this["ShowFilters"] = value;
      }
    }

    [global::System.Configuration.UserScopedSettingAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public global::System.Collections.Specialized.StringCollection LastUsed
    {
      get
      {
        return ((global::System.Collections.Specialized.StringCollection)(this["LastUsed"]));
      }
      set
      {
        this["LastUsed"] = value;
      }
    }

    [global::System.Configuration.UserScopedSettingAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Configuration.DefaultSettingValueAttribute("False")]
    public bool ShowFolders
    {
      get
      {
        return ((bool)(this["ShowFolders"]));
      }
      set
      {
        this["ShowFolders"] = value;
      }
    }

    [global::System.Configuration.ApplicationScopedSettingAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Configuration.DefaultSettingValueAttribute("True")]
    public bool ShowCopyAsCutWarning
    {
      get
      {
        return ((bool)(this["ShowCopyAsCutWarning"]));
      }
    }
  }
}
