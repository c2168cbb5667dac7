using System;
using System.Diagnostics;
using System.IO;

/// <summary>Runs the built programs under mono from the shared bin folder, as a user does.</summary>
static class Programs
{
    public static readonly string Root = FindRoot();
    public static readonly string Bin = Path.Combine(Root, "bin");

    static string FindRoot()
    {
        var dir = AppContext.BaseDirectory;
        while (!Directory.Exists(Path.Combine(dir, "002_WinDumpSet"))) dir = Path.GetDirectoryName(dir);
        return dir;
    }

    /// <summary>A new empty folder for Mono's HKLM registry, or for a database.</summary>
    public static string TempFolder()
    {
        var dir = Path.Combine(Path.GetTempPath(), "windump-" + Path.GetRandomFileName());
        Directory.CreateDirectory(dir);
        return dir;
    }

    public static ProcessStartInfo StartInfo(string registry, string exe, params string[] args)
    {
        var info = new ProcessStartInfo("mono") { WorkingDirectory = Bin, UseShellExecute = false,
            RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true };
        info.ArgumentList.Add(exe);
        foreach (var arg in args) info.ArgumentList.Add(arg);
        info.Environment["MONO_REGISTRY_PATH"] = registry;
        return info;
    }

    /// <summary>Runs the program with the given standard input and returns what it printed.</summary>
    public static string Run(string registry, string input, string exe, params string[] args)
    {
        using var process = Process.Start(StartInfo(registry, exe, args));
        process.StandardInput.Write(input);
        process.StandardInput.Close();
        var error = process.StandardError.ReadToEndAsync();
        var output = process.StandardOutput.ReadToEnd();
        process.WaitForExit();
        return output + error.Result;
    }
}
