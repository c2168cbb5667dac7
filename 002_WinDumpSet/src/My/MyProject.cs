namespace WinDumpSet.My
{
    /// <summary>
    /// The My objects that the program calls: its console application and its computer.
    /// </summary>
    [global::Microsoft.VisualBasic.HideModuleName()]
    internal static class MyProject
    {
        private static readonly MyApplication application = new MyApplication();
        private static readonly MyComputer computer = new MyComputer();

        internal static MyApplication Application
        {
            get
            {
                return application;
            }
        }

        internal static MyComputer Computer
        {
            get
            {
                return computer;
            }
        }
    }
}
