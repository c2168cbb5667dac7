namespace WinDumpSet.My
{
    using System.Diagnostics;
    using System.CodeDom.Compiler;
    using System.ComponentModel;

    /// <summary>
    /// Application class for the console program
    /// </summary>
    [GeneratedCode("MyTemplate", "8.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    internal class MyApplication : Microsoft.VisualBasic.ApplicationServices.ConsoleApplicationBase
    {
        [DebuggerNonUserCode()]
        public MyApplication() : base()
        {
        }
    }
}
