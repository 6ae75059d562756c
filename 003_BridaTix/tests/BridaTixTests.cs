/*
 * Runs BridaTix under mono in a sandbox. With an empty registry it reports no components, and with
 * one key seeded it reaches activation and prints the error caught in its main routine.
 */
using Xunit;

public class BridaTixTests
{
    [Fact]
    public void ReportsThatNoComponentIsInstalled()
    {
        using (var sandbox = new MonoSandbox())
        {
            Assert.Contains("No Briderix DLLs were found. No Toolbox tabs will be added.", sandbox.Run("BridaTix.exe"));
        }
    }

    [Fact]
    public void AnInstalledComponentReachesVisualStudiosActivation()
    {
        using (var sandbox = new MonoSandbox())
        {
            sandbox.SetLocalMachineValue(@"SOFTWARE\Microsoft\.NETFramework\AssemblyFolders\Briderix.PowerTCP.Ftp", "", @"\tmp\lib");
            Assert.Contains("ERROR IN MAIN: Unmanaged activation is not supported", sandbox.Run("BridaTix.exe", "FTP"));
        }
    }
}
