/*
 * Adds or removes Visual Studio 2005 toolbox tabs for Briderix component assemblies that it finds
 * through the registry. For each assembly it drives a new Visual Studio instance over COM
 * automation. Main first registers the class as an OLE message filter, so that calls the busy
 * automation server rejects are retried instead of failing. It then waits until no devenv process
 * is running, reads an optional /u switch and a tool flag, and turns the flag into registry keys
 * and then into DLL paths. Each path is mapped to a tab name by its file name. Adding opens a
 * throwaway project, creates the tab and adds the assembly's components; removing deletes the tab
 * by name.
 */
using System;
using System.Collections;
using System.IO;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Windows.Forms;
using Microsoft.Win32;

using EnvDTE;
using EnvDTE80;

namespace EvdeRix
{
    /// <summary>
    /// Declares the standard COM IOleMessageFilter interface so that CoRegisterMessageFilter can
    /// accept this class. PreserveSig on each method hands the int results back to COM as they are,
    /// instead of turning them into HRESULT exceptions.
    /// </summary>
    [ComImport,
    Guid("00000016-0000-0000-C000-000000000046"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IOleMessageFilter
    {
        [PreserveSig]
        int HandleInComingCall(int dwCallType, IntPtr hTaskCaller,
                                  int dwTickCount, IntPtr lpInterfaceInfo);

        [PreserveSig]
        int RetryRejectedCall(IntPtr hTaskCallee, int dwTickCount, int dwRejectType);

        [PreserveSig]
        int MessagePending(IntPtr hTaskCallee, int dwTickCount, int dwPendingType);
    }

    /// <summary>
    /// Program implements the message filter itself, so Register can pass the instance to COM. All
    /// the other work is done in static methods.
    /// </summary>
    class Program : IOleMessageFilter
    {
	    /// <summary>
	    /// Path under HKEY_LOCAL_MACHINE. Each subkey here is read as an assembly name whose
	    /// default value is the folder that holds the DLL.
	    /// </summary>
	    private const string AssemblyFoldersKey = @"SOFTWARE\Microsoft\.NETFramework\AssemblyFolders";

	    /// <summary>
	    /// A message filter can only be registered on a single-threaded apartment thread, so Main
	    /// must keep this attribute.
	    /// </summary>
	    [STAThread]
        static void Main(string[] args)
        {
            // The instance exists only to serve as the registered filter for this thread.
            Program program = new Program();
            // Registration happens before any DTE call, so every automation call below goes
            // through RetryRejectedCall.
            program.Register();

            try
            {
                DialogResult result = DialogResult.Retry;

                // Tbx program cannot run until Visual Studio has been closed.

                while (result == DialogResult.Retry)
                {
                    // Retry from the message box repeats the check, OK means no devenv was found
                    // and ends the loop, and Cancel exits the program.
                    result = CheckProcess();

                    if (result == DialogResult.Cancel)
                        return;
                }

                // Parse command-line ...

                string tbxFlag = "";
                bool addTab = true;

                // One argument is the tool flag. Two arguments are a switch and then the flag; any
                // second argument is taken as the flag even when the first is not /u. Zero or more
                // than two arguments end the program silently.
                if (args.Length == 1)
                    tbxFlag = args[0];
                else
                    if (args.Length == 2)
                    {
                        // The switch comparison ignores case, so "/U" also selects removal.
                        if (args[0].ToLower() == "/u")
                            addTab = false;

                        tbxFlag = args[1];
                    }
                    else
                        return;

                // Get Briderix assembly paths (based on the /tbx flag provided) ...

                string[] assemblyPaths = GetAssemblyPaths(tbxFlag);

                // Null covers every "nothing found" outcome of GetAssemblyPaths: no matching keys,
                // an unknown flag, or keys without a folder value.
                if (assemblyPaths == null)
                {
                    Console.WriteLine("No Briderix DLLs were found. No Toolbox tabs will be added.");
                    return;
                }

                // Add (or remove) items to (or from) a VS Toolbox tab ...

                for (int i = 0; i < assemblyPaths.Length; i++)
                {
                    // Each assembly is handled on its own, so a path that gets no tab name is
                    // skipped without stopping the others.
                    if (addTab)
                        AddToolBoxItems(assemblyPaths[i]);
                    else
                        RemoveToolBoxItems(assemblyPaths[i]);
                }
            }
            catch (Exception e)
            {
                // Any exception, including COM failures from Visual Studio automation, ends the
                // loop here, and only its message is shown.
                Console.WriteLine("ERROR: " + e.Message);
            }

            // These run only when the loop completes or an exception is caught; the early returns
            // above skip them. They finalize any COM wrappers that are still pending.
            GC.Collect();
            GC.WaitForPendingFinalizers();
        }

        /// <summary>
        /// Opens a new Visual Studio instance, gives it a temporary project, adds a tab named after
        /// the assembly with the assembly's components, and then deletes the temporary solution
        /// folder and file.
        /// </summary>
        private static void AddToolBoxItems(string assemblyPath)
        {
            // A null name means the file name is not one of the known Briderix DLLs, so nothing is
            // launched.
            string tabName = GetTabName(assemblyPath);
            if (tabName == null)
                return;

            // This test is case-sensitive, but it matches exactly the three PowerWEB tab names
            // that GetTabName produces.
            if (tabName.IndexOf("PowerWEB") > -1)
                Console.WriteLine("Adding " + tabName + " for ASP.NET to VS 2005 ...");
            else
                Console.WriteLine("Adding " + tabName + " for .NET to VS 2005 ...");

            // Create a new instance of VS ...

            Type TVisStudio = Type.GetTypeFromProgID("VisualStudio.DTE.8.0");
            // The true argument allows a non-public constructor. Each call launches a separate
            // Visual Studio instance, so several assemblies mean several launches.
            DTE dte = (DTE)Activator.CreateInstance(TVisStudio, true);

            // Create temporary solution ...

            string solutionName = Path.GetFileNameWithoutExtension(Path.GetTempFileName());
            // GetTempPath ends with a separator, so plain concatenation works. For example, a temp
            // file "tmp1A.tmp" gives a folder such as "%TEMP%\tmp1A". GetTempFileName also creates
            // that empty .tmp file on disk, beside the folder.
            string solutionPath = String.Format("{0}{1}", Path.GetTempPath(), solutionName);

            // Solution2 is needed because GetProjectTemplate and AddFromTemplate are not on the
            // base Solution interface.
            Solution2 sol = dte.Solution as Solution2;
            string tempProjPath = sol.GetProjectTemplate("WindowsApplication.zip", "CSharp");
            // Creates a C# Windows application named "dummyproj" in the temp-based folder, so the
            // instance has an open project before the toolbox is reached.
            sol.AddFromTemplate(tempProjPath, solutionPath, "dummyproj", false);

            // Get access to toolbox items via the toolbox object ...
            
            Window window = dte.Windows.Item(EnvDTE.Constants.vsWindowKindToolbox);
            EnvDTE.ToolBox toolbox = (EnvDTE.ToolBox)window.Object;
            
            // Adds a new tab by name; this method does not look for an existing tab with the same
            // name first.
            ToolBoxTab tab = toolbox.ToolBoxTabs.Add(tabName);
            tab.Activate();
            // In the .NET component format, the second argument is the assembly path, and the
            // toolbox loads the components from that assembly.
            tab.ToolBoxItems.Add("MyUserControl", assemblyPath, vsToolBoxItemFormat.vsToolBoxItemFormatDotNETComponent);

            // Close temporary solution, then delete it and its temp file ...
            dte.Solution.Close(false);
            // The solution is closed without saving before its folder is deleted recursively.
            Directory.Delete(solutionPath, true);
            // The temp file name is rebuilt from the folder path, because solutionName was taken
            // without its ".tmp" extension.
            File.Delete(solutionPath + ".tmp");

            // Release objects ...
            System.Runtime.InteropServices.Marshal.ReleaseComObject(dte);

            Console.WriteLine("Done.");
        }

        /// <summary>
        /// Opens a new Visual Studio instance and deletes the tab whose name matches the assembly.
        /// No temporary project is opened here.
        /// </summary>
        private static void RemoveToolBoxItems(string assemblyPath)
        {
            string tabName = GetTabName(assemblyPath);
            if (tabName == null)
                return;

            Console.WriteLine("Removing " + tabName + " from Visual Studio 2005 ...");

            // Create a new instance of VS ...
            Type TVisStudio = Type.GetTypeFromProgID("VisualStudio.DTE.8.0");
            DTE dte = (DTE)Activator.CreateInstance(TVisStudio, true);

            // Get access to toolbox items via the toolbox object ...
            Window window = dte.Windows.Item(EnvDTE.Constants.vsWindowKindToolbox);
            EnvDTE.ToolBox toolbox = (EnvDTE.ToolBox)window.Object;
            
            // Looks up the tab by the same name AddToolBoxItems would have given it, so tab names
            // must stay in step between adding and removing.
            ToolBoxTab tab = toolbox.ToolBoxTabs.Item(tabName);
            tab.Activate();
            tab.Delete();

            // Release objects ...
            System.Runtime.InteropServices.Marshal.ReleaseComObject(dte);

            Console.WriteLine("Done.");
        }

        /// <summary>
        /// Matches the lower-cased full path against known DLL file-name suffixes and returns the
        /// tab title, or null for any other file. No suffix is the end of another, so the order of
        /// the tests does not change the result.
        /// </summary>
        private static string GetTabName(string assemblyPath)
        {
            string tabName = null;

            if (assemblyPath.ToLower().EndsWith("briderix.powersnmp.dll"))
                tabName = "PowerSNMP";
            else
                if (assemblyPath.ToLower().EndsWith("briderix.powertcp.ftp.dll"))
                    tabName = "PowerTCP FTP";
                else
                    if (assemblyPath.ToLower().EndsWith("briderix.powertcp.secureftp.dll"))
                        tabName = "PowerTCP Secure FTP";
                    else
                        if (assemblyPath.ToLower().EndsWith("briderix.powertcp.mail.dll"))
                            tabName = "PowerTCP Mail";
                        else
                            if (assemblyPath.ToLower().EndsWith("briderix.powertcp.securemail.dll"))
                                tabName = "PowerTCP Secure Mail";
                            else
                                if (assemblyPath.ToLower().EndsWith("briderix.powertcp.sockets.dll"))
                                    tabName = "PowerTCP Sockets";
                                else
                                    if (assemblyPath.ToLower().EndsWith("briderix.powertcp.sslsockets.dll"))
                                        tabName = "PowerTCP SSL Sockets";
                                    else
                                        if (assemblyPath.ToLower().EndsWith("briderix.powertcp.telnet.dll"))
                                            tabName = "PowerTCP Telnet";
                                        else
                                            if (assemblyPath.ToLower().EndsWith("briderix.powertcp.emulation.vt.dll"))
                                                tabName = "PowerTCP Emulation";
                                            else
                                                if (assemblyPath.ToLower().EndsWith("briderix.powertcp.zip.dll"))
                                                    tabName = "PowerTCP Zip Compression";
                                                else
                                                    if (assemblyPath.ToLower().EndsWith("briderix.powerweb.livecontrols.dll"))
                                                        tabName = "PowerWEB LiveControls";
                                                    else
                                                        if (assemblyPath.ToLower().EndsWith("briderix.powerweb.zoom.dll"))
                                                            tabName = "PowerWEB Zoom";
                                                        else
                                                            if (assemblyPath.ToLower().EndsWith("briderix.powerweb.textbox.dll"))
                                                                tabName = "PowerWEB TextBox";

            // Null here makes both callers return without starting Visual Studio.
            return (tabName);
        }

        /// <summary>
        /// Returns OK when no devenv process is found. Otherwise it returns the user's Retry or
        /// Cancel choice from the message box.
        /// </summary>
        private static DialogResult CheckProcess()
        {
            bool visualStudioRunning = false;
            System.Diagnostics.Process[] processList = System.Diagnostics.Process.GetProcesses();
            foreach (System.Diagnostics.Process process in processList)
            {
                // ProcessName has no ".exe" extension, and this comparison is case-sensitive. A
                // process that has ended since the listing throws on this read and is passed over.
                string processName;
                try
                {
                    processName = process.ProcessName;
                }
                catch (InvalidOperationException)
                {
                    continue;
                }

                if (processName == "devenv")
                {
                    visualStudioRunning = true;
                    // One match is enough to show the prompt, so the scan stops at the first
                    // devenv found.
                    break;
                }
            }

            if (visualStudioRunning)
            {
                string message = "Visual Studio is running. Please stop all instances of devenv.exe";
                string caption = "DEVENV.EXE detected";

                return (MessageBox.Show(message, caption, MessageBoxButtons.RetryCancel));
            }
            else
                return (DialogResult.OK);
        }

	    /// <summary>
	    /// Turns the tool flag into registry keys, reads each key's folder, and builds the DLL path
	    /// from it. It returns null when there are no keys or no folders, and otherwise an array
	    /// with only the paths that were found.
	    /// </summary>
	    private static string[] GetAssemblyPaths(string tool)
        {
            string[] assemblyPaths = null;

            // First, get keys to Briderix assemblies installed on this computer ...
            ArrayList keys = GetBriderixKeys(tool);
            // GetBriderixKeys returns null only when the AssemblyFolders key itself is missing.
            if (keys == null)
                return null;

            // An unknown flag gives an empty list, which is treated the same as no keys.
            if (keys.Count == 0)
                return null;

            // With the Briderix key, get the full assembly path ...
            try
            {
                // The array is sized for every key, but i advances only for keys present under
                // AssemblyFolders that name a folder. It is then cut to the found ones.
                assemblyPaths = new string[keys.Count];
                int i = 0;
                int found = 0;

                foreach (string briderixKey in keys)
                {
                    // The subkey is opened read-only. A key named by the flag but not installed
                    // comes back null and is skipped.
                    RegistryKey assemblyFolder = Registry.LocalMachine.OpenSubKey(AssemblyFoldersKey + @"\" + briderixKey);
                    if (assemblyFolder != null && assemblyFolder.GetValue("") != null)
                    {
                        // The Emulation key names a DLL with an extra ".Vt" in its name. Every
                        // other key maps to its own name plus ".dll"; for example,
                        // "Briderix.PowerSNMP" with folder F gives "F\Briderix.PowerSNMP.dll".
                        if (briderixKey.ToUpper() == "BRIDERIX.POWERTCP.EMULATION")
                            assemblyPaths[i++] = assemblyFolder.GetValue("").ToString() + @"\Briderix.PowerTCP.Emulation.Vt.dll";
                        else
                            assemblyPaths[i++] = assemblyFolder.GetValue("").ToString() + @"\" + briderixKey + ".dll";

                        found++;
                    }
                    // Closes every key that was opened, including one without a default value.
                    assemblyFolder?.Close();
                }

                if (found == 0)
                    return null;
                Array.Resize(ref assemblyPaths, found);
            }
            catch (Exception exc)
            {
                // After an error, the array is returned as it stood when the exception was thrown.
                Console.WriteLine("Error getting assembly paths: " + exc.Message);
            }

            return (assemblyPaths);
        }

        /// <summary>
        /// An empty flag collects every AssemblyFolders subkey beginning with "BRIDERIX." (any case). A
        /// named flag maps to exactly one key. An unknown flag gives an empty list rather than
        /// null.
        /// </summary>
        private static ArrayList GetBriderixKeys(string Tool)
        {
            // Keys are added in registry enumeration order when the flag is empty, or as a single
            // entry when a flag is named.
            ArrayList assemblyKeys = new ArrayList();

            try
            {
                if (Tool == "")
                {
                    // Add all Briderix keys found ...

                    RegistryKey registryKey = Registry.LocalMachine.OpenSubKey(AssemblyFoldersKey);
                    // Returns null when the AssemblyFolders key is missing. This is the only path
                    // that returns null; it differs from an empty list, but callers treat both the
                    // same way.
                    if (registryKey == null)
                        return null;

                    string[] subKeys = registryKey.GetSubKeyNames();
                    // The names are copied into an array first, so the key can be closed before
                    // the loop.
                    registryKey.Close();

                    foreach (string key in subKeys)
                    {
                        if (key.ToUpper().StartsWith("BRIDERIX."))
                            assemblyKeys.Add(key);
                    }
                }
                else
                {
                    // Upper-casing makes the flag case-insensitive. Flags that do not match any
                    // case leave the list empty.
                    switch (Tool.ToUpper())
                    {
                        case "ZOOM":
                            assemblyKeys.Add("Briderix.PowerWEB.Zoom");
                            break;
                        case "LIVECONTROLS":
                            assemblyKeys.Add("Briderix.PowerWEB.LiveControls");
                            break;
                        case "SNMP":
                            assemblyKeys.Add("Briderix.PowerSNMP");
                            break;
                        case "TEXTBOX":
                            assemblyKeys.Add("Briderix.PowerWEB.TextBox");
                            break;
                        case "SOCKETS":
                            assemblyKeys.Add("Briderix.PowerTCP.Sockets");
                            break;
                        case "SSLSOCKETS":
                            assemblyKeys.Add("Briderix.PowerTCP.SslSockets");
                            break;
                        case "MAIL":
                            assemblyKeys.Add("Briderix.PowerTCP.Mail");
                            break;
                        case "SECUREMAIL":
                            assemblyKeys.Add("Briderix.PowerTCP.SecureMail");
                            break;
                        case "FTP":
                            assemblyKeys.Add("Briderix.PowerTCP.Ftp");
                            break;
                        case "SECUREFTP":
                            assemblyKeys.Add("Briderix.PowerTCP.SecureFtp");
                            break;
                        case "TELNET":
                            assemblyKeys.Add("Briderix.PowerTCP.Telnet");
                            break;
                        case "EMULATION":
                            assemblyKeys.Add("Briderix.PowerTCP.Emulation");
                            break;
                        case "ZIP":
                            assemblyKeys.Add("Briderix.PowerTCP.Zip");
                            break;
                    }
                }
            }
            catch (Exception exc)
            {
                // After an error, the list is returned with whatever keys were added before the
                // exception.
                Console.WriteLine("Error getting assembly keys: " + exc.Message);
            }

            return (assemblyKeys);
        }

        /// <summary>
        /// Sets this instance as the message filter for the calling STA thread. The filter it
        /// replaces is returned but not kept.
        /// </summary>
        void Register()
        {
            IOleMessageFilter oldFilter;
            CoRegisterMessageFilter(this, out oldFilter);
        }

        /// <summary>
        /// Clears the thread's message filter by registering null.
        /// </summary>
        void Revoke()
        {
            IOleMessageFilter oldFilter;
            CoRegisterMessageFilter(null, out oldFilter);
        }

        public int HandleInComingCall(int dwCallType, IntPtr hTaskCaller,
                                      int dwTickCount, IntPtr lpInterfaceInfo)
        {
            // Zero is SERVERCALL_ISHANDLED, so incoming calls are always accepted.
            return 0;
        }

        public int RetryRejectedCall(IntPtr hTaskCallee, int dwTickCount,
                                     int dwRejectType)
        {
            // A reject type of 2 is SERVERCALL_RETRYLATER. Returning 200 asks COM to retry after
            // 200 milliseconds, which covers Visual Studio being busy while it starts up or opens
            // the project.
            if (dwRejectType == 2)
                return 200;

            // -1 tells COM to cancel the call, so any other rejection shows up as an exception in
            // the caller.
            return -1;
        }

        public int MessagePending(IntPtr hTaskCallee, int dwTickCount,
                                  int dwPendingType)
        {
            // 2 is PENDINGMSG_WAITDEFPROCESS, which lets default message handling go on while an
            // outgoing call waits.
            return 2;
        }

        /// <summary>
        /// The return HRESULT is ignored by Register and Revoke.
        /// </summary>
        [DllImport("ole32.dll")]
        private static extern int CoRegisterMessageFilter(
            IOleMessageFilter newFilter,
            out IOleMessageFilter oldFilter);
    }
}
