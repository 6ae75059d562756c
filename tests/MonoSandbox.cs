// Test helper for the C# parts: runs a built program under mono as a user would, in a sandbox of
// its own (registry, home folder and IIS metabase), with MONO_IOMAP=all and no display.
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security;

sealed class MonoSandbox : IDisposable
{
    public readonly string Root = Path.Combine(Path.GetTempPath(), "sandbox-" + Guid.NewGuid().ToString("N"));

    public MonoSandbox()
    {
        Directory.CreateDirectory(Path.Combine(Root, "home"));
    }

    /// <summary>Sets a string value under HKEY_LOCAL_MACHINE the way Mono's registry keeps it.</summary>
    public void SetLocalMachineValue(string keyPath, string name, string value)
    {
        string folder = Path.Combine(new[] { Root, "registry", "LocalMachine" }.Concat(keyPath.ToLowerInvariant().Split('\\')).ToArray());
        Directory.CreateDirectory(folder);
        File.WriteAllText(Path.Combine(folder, "values.xml"),
            "<values>\n<value name=\"" + SecurityElement.Escape(name) + "\" type=\"string\">" + SecurityElement.Escape(value) + "</value>\n</values>\n");
    }

    /// <summary>Runs mono on the program beside the test assembly and returns what it printed.</summary>
    public string Run(string program, params string[] args)
    {
        var info = new ProcessStartInfo("mono",
            string.Join(" ", new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program) }.Concat(args).Select(a => "\"" + a + "\"")))
        {
            UseShellExecute = false,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            WorkingDirectory = Root,
        };
        info.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(Root, "registry");
        info.EnvironmentVariables["HOME"] = Path.Combine(Root, "home");
        info.EnvironmentVariables["MONO_IOMAP"] = "all";
        info.EnvironmentVariables.Remove("DISPLAY");
        using (Process process = Process.Start(info))
        {
            var error = process.StandardError.ReadToEndAsync();
            string output = process.StandardOutput.ReadToEnd();
            if (!process.WaitForExit(60000))
                process.Kill();
            return output + error.Result;
        }
    }

    public void Dispose()
    {
        try { Directory.Delete(Root, true); } catch (IOException) { }
    }
}
