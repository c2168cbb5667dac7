/*
 * Runs WinDumpSet.exe with no argument and empty input, and expects its usage message.
 */
using Xunit;

public class HelpTests
{
    [Fact]
    public void NoArgumentPrintsWhatTheArgumentIs()
    {
        var output = Programs.Run(Programs.TempFolder(), "", "WinDumpSet.exe");
        Assert.Contains("Программа принимает один параметр - строка подключения к SQL-серверу", output);
    }
}
