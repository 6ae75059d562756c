/*
 * Runs the built EvdeRix program under mono in a fresh sandbox and checks its printed output
 * against keys seeded under the AssemblyFolders registry path. Each test seeds keys with
 * SetLocalMachineValue before calling Run, and disposing the sandbox deletes its registry folder
 * so no key carries into another test.
 */
using Xunit;

public class EvdeRixTests
{
    const string AssemblyFolders = @"SOFTWARE\Microsoft\.NETFramework\AssemblyFolders\";

    [Fact]
    public void AddsTheNamedComponentUpToVisualStudiosActivation()
    {
        using (var sandbox = new MonoSandbox())
        {
            // An empty value name sets the key's default value, which holds the folder path.
            sandbox.SetLocalMachineValue(AssemblyFolders + "Briderix.PowerTCP.Ftp", "", @"\tmp\lib");
            string output = sandbox.Run("EvdeRix.exe", "FTP");
            Assert.Contains("Adding PowerTCP FTP for .NET to VS 2005 ...", output);
            // Under mono the run gets as far as activation and prints this error, so the test
            // checks for it.
            Assert.Contains("ERROR: Unmanaged activation is not supported", output);
        }
    }

    [Fact]
    public void RemovesEmulationThroughItsVtAssembly()
    {
        using (var sandbox = new MonoSandbox())
        {
            sandbox.SetLocalMachineValue(AssemblyFolders + "Briderix.PowerTCP.Emulation", "", @"\tmp\lib");
            Assert.Contains("Removing PowerTCP Emulation from Visual Studio 2005 ...", sandbox.Run("EvdeRix.exe", "/u", "EMULATION"));
        }
    }

    [Fact]
    public void AnEmptyFlagTakesOnlyKeysThatBeginWithBriderix()
    {
        using (var sandbox = new MonoSandbox())
        {
            sandbox.SetLocalMachineValue(AssemblyFolders + "NotBriderix.PowerTCP.Ftp", "", @"\tmp\lib");
            Assert.Contains("No Briderix DLLs were found. No Toolbox tabs will be added.", sandbox.Run("EvdeRix.exe", ""));
            // SetLocalMachineValue lowercases key paths, so this uppercase prefix reaches the
            // program in lowercase.
            sandbox.SetLocalMachineValue(AssemblyFolders + "BRIDERIX.PowerSNMP", "", @"\tmp\lib");
            Assert.Contains("Adding PowerSNMP for .NET to VS 2005 ...", sandbox.Run("EvdeRix.exe", ""));
        }
    }

    [Fact]
    public void ReportsNoKeysAndIgnoresAWrongNumberOfArguments()
    {
        using (var sandbox = new MonoSandbox())
        {
            Assert.Contains("No Briderix DLLs were found. No Toolbox tabs will be added.", sandbox.Run("EvdeRix.exe", "FTP"));
            // This key holds only a value named Note and no default value, and the expected output
            // is still none found.
            sandbox.SetLocalMachineValue(AssemblyFolders + "Briderix.PowerTCP.Ftp", "Note", "no folder");
            Assert.Equal("No Briderix DLLs were found. No Toolbox tabs will be added.\n", sandbox.Run("EvdeRix.exe", "FTP"));
            // Zero arguments, or three as below, print nothing at all.
            Assert.Equal("", sandbox.Run("EvdeRix.exe"));
            Assert.Equal("", sandbox.Run("EvdeRix.exe", "/u", "FTP", "ZIP"));
        }
    }
}
