namespace WinDumpSet.My
{
    /// <summary>
    /// The program's settings; it declares none, and MySettingsProperty hands out the one instance.
    /// </summary>
    internal sealed partial class MySettings : global::System.Configuration.ApplicationSettingsBase
    {
        private static readonly MySettings defaultInstance = (MySettings)Synchronized(new MySettings());

        public static MySettings Default
        {
            get
            {
                return defaultInstance;
            }
        }
    }
}
