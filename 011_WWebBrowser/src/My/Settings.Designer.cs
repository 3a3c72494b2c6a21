namespace WWebBrowser.My {

  /// <summary>
  /// The project's settings; it defines none, so Default is the only member.
  /// </summary>
  [global::System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0")]
  internal sealed partial class MySettings : global::System.Configuration.ApplicationSettingsBase {

    private static MySettings defaultInstance = ((MySettings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new MySettings())));

    public static MySettings Default {
      get {
        return defaultInstance;
      }
    }
  }
}
