/*
 * Registers Briderix component assemblies as tabs in the IDE's Toolbox. Main first waits until no
 * process named devenv is running, and the user can retry or cancel. It then builds a list of
 * registry key names: either every Briderix entry under the assembly-folders key, or the one key
 * chosen by the first argument. Each key becomes a DLL path built from its folder value, and each
 * path becomes a tab name. For each path with a known tab name, a separate IDE instance is started
 * over COM, given the tab and its item if that tab is absent, and then quit.
 */
using System;
using System.Collections;
using Microsoft.Win32;
using System.Windows.Forms;

namespace BridaTix
{
    class MainClass
	{
		/// <summary>
		/// Registry path under HKEY_LOCAL_MACHINE whose subkeys each hold an assembly folder in
		/// their default value.
		/// </summary>
		const string AssemblyFoldersKey = @"SOFTWARE\Microsoft\.NETFramework\AssemblyFolders";

		[STAThread]
		static void Main(string[] args)
		{
			try
			{
				// Starting at Retry makes the loop run the process check at least once.
				DialogResult answer = DialogResult.Retry;
				while (answer == DialogResult.Retry) 
				{
					answer = CheckProcess();
					if (answer == DialogResult.Cancel) 
					{
						// Cancel ends the program before the registry or IDE is touched. OK,
						// returned when no devenv is found, ends the loop.
						return;}
				}

                // An empty tool selects every Briderix key in the registry, and a named tool
                // selects one fixed key.
                string tool = "";
                if (args.Length > 0)
                    tool = args[0];

				string[] assemblyPaths = GetAssemblyPaths(tool);
				if (assemblyPaths == null) 
				{
					// Reached both when no keys match and when none of the matching keys yields a
					// folder, including an unrecognised tool argument.
					Console.WriteLine("No Briderix DLLs were found. No Toolbox tabs will be added.");
					return;
				}

				foreach (string sPath in assemblyPaths) 
				{
					// Every path gets the same ProgID, so each one starts and quits its own IDE
					// instance.
					AddToolBoxItems(GetTabName(sPath), sPath, "VisualStudio.DTE.7.1");
				}
			}
			catch (Exception e)
			{
				Console.WriteLine("ERROR IN MAIN: " + e.Message);
			}
		}

		private static DialogResult CheckProcess() 
		{
            bool DEVENVFound = false;

			foreach (System.Diagnostics.Process p in System.Diagnostics.Process.GetProcesses()) 
			{
				// ProcessName has no ".exe" extension, and this match is exact and case-sensitive. A
				// process that has ended since the listing throws on this read and is passed over.
				string processName;
				try 
				{
					processName = p.ProcessName;
				}
				catch (InvalidOperationException) 
				{
					continue;
				}

				if (processName == "devenv")
				{
					// One match is enough, so the scan stops here.
					DEVENVFound = true;
					break;
				}
			}

			{
				string msg, strTitle;
				if (DEVENVFound)
				{
					msg = "Visual Studio is running. Please stop all instances of devenv.exe";
					strTitle = "DEVENV.EXE detected";
					// The caller loops again on Retry and exits on Cancel.
					return MessageBox.Show(msg, strTitle, MessageBoxButtons.RetryCancel);
				}
				else 
				{
					return DialogResult.OK;
				}
			}
		}

		private static string GetTabName(string assemblyPath)
		{
            // Matching is a case-insensitive suffix test on the full path. For example,
            // C:\Lib\Briderix.PowerTCP.Ftp.dll gives "PowerTCP FTP". Any other file gives "",
            // which AddToolBoxItems skips.
            if (assemblyPath.ToLower().EndsWith("briderix.powertcp.ftp.dll"))
                return "PowerTCP FTP";
            else if (assemblyPath.ToLower().EndsWith("briderix.powersnmp.dll"))
                return "PowerSNMP";
            else if (assemblyPath.ToLower().EndsWith("briderix.powertcp.secureftp.dll"))
                return "PowerTCP Secure FTP";
            else if (assemblyPath.ToLower().EndsWith("briderix.powertcp.mail.dll"))
                return "PowerTCP Mail";
            else if (assemblyPath.ToLower().EndsWith("briderix.powertcp.securemail.dll"))
                return "PowerTCP Secure Mail";
            else if (assemblyPath.ToLower().EndsWith("briderix.powertcp.sockets.dll"))
                return "PowerTCP Sockets";
            else if (assemblyPath.ToLower().EndsWith("briderix.powertcp.sslsockets.dll"))
                return "PowerTCP SSL Sockets";
            else if (assemblyPath.ToLower().EndsWith("briderix.powertcp.telnet.dll"))
                return "PowerTCP Telnet";
            else if (assemblyPath.ToLower().EndsWith("briderix.powertcp.emulation.vt.dll"))
                return "PowerTCP Emulation";
            else if (assemblyPath.ToLower().EndsWith("briderix.powertcp.zip.dll"))
                return "PowerTCP Zip Compression";
            else if (assemblyPath.ToLower().EndsWith("briderix.powerweb.livecontrols.dll"))
                return "PowerWEB LiveControls";
            else if (assemblyPath.ToLower().EndsWith("briderix.powerweb.zoom.dll"))
                return "PowerWEB Zoom";
            else if (assemblyPath.ToLower().EndsWith("briderix.powerweb.textbox.dll"))
                return "PowerWEB TextBox";
            else
                return "";
		}

		private static string[] GetAssemblyPaths(string tool) 
		{
			string[] assemblyPaths = null;
			// Null means the assembly-folders key itself is missing. An empty list means nothing
			// matched, as with an unknown tool name.
			ArrayList briderixKeys = GetBriderixKeys(tool);
			if(briderixKeys == null)
				return null;
			if(briderixKeys.Count == 0) 
				return null;

			try 
			{
				// The array is sized for every key. It is filled from the front, only keys that
				// open in the registry and name a folder get a slot, and it is cut to those.
				assemblyPaths = new string[briderixKeys.Count];
				// i and j are raised together, so both count the filled slots.
				int i = 0, j = 0;
				foreach(string briderixKey in briderixKeys) 
				{
					// A key listed by name but absent from the registry gives null here and is
					// skipped.
					RegistryKey assemblyFolders = Registry.LocalMachine.OpenSubKey(AssemblyFoldersKey + @"\" + briderixKey);
					if(assemblyFolders != null && assemblyFolders.GetValue("") != null)
					{
						// The Emulation key names its folder, but the file taken from it is the Vt
						// DLL, whose name GetTabName maps to "PowerTCP Emulation".
						if(briderixKey.ToUpper() == "BRIDERIX.POWERTCP.EMULATION")
						{
							assemblyPaths[i++] = assemblyFolders.GetValue("").ToString() + @"\Briderix.PowerTCP.Emulation.Vt.dll";
						}
						else
						{
							// The path is the key's default value, a backslash, the key name and
							// ".dll". For example, folder C:\Lib with key Briderix.PowerTCP.Ftp gives
							// C:\Lib\Briderix.PowerTCP.Ftp.dll.
							assemblyPaths[i++] = assemblyFolders.GetValue("").ToString() + @"\" + briderixKey + ".dll";
						}
						j++;
					}
					// The key is closed even when it has no default value; the null-conditional
					// call skips keys that failed to open.
					assemblyFolders?.Close();
				}

				if(j == 0)
					return null;
				// Drops the unused trailing slots. For example, three keys with two readable
				// folders leave an array of length two.
				Array.Resize(ref assemblyPaths, j);
			}
			catch(Exception e)
			{
				Console.WriteLine("Error getting assembly paths: " + e.Message);
			}

			// After an exception this returns the array as it was at that point, which may still
			// hold unfilled slots.
			return assemblyPaths;
		}

		private static ArrayList GetBriderixKeys(string Tool) 
		{
			ArrayList briderixKeys = new ArrayList();

			try 
			{
				// Main passes "" when there are no arguments, so this branch is the default.
				if (Tool == "") 
				{
					RegistryKey assemblyFolders = Registry.LocalMachine.OpenSubKey(AssemblyFoldersKey);
					if(assemblyFolders == null)
						return null;

					foreach(string subKey in assemblyFolders.GetSubKeyNames()) 
					{
						// The prefix test is case-insensitive, so every "Briderix." folder entry is
						// picked up.
						if (subKey.ToUpper().StartsWith("BRIDERIX.")) 
						{
							briderixKeys.Add(subKey);
						}
					}
					assemblyFolders.Close();
				}
                else
                {
                    // The argument is matched case-insensitively. For example, "ftp" and "FTP"
                    // both select "Briderix.PowerTCP.Ftp". Any other value adds nothing.
                    switch (Tool.ToUpper())
                    {
                        case "LIVECONTROLS":
                            briderixKeys.Add("Briderix.PowerWEB.LiveControls");
                            break;
                        case "ZOOM":
                            briderixKeys.Add("Briderix.PowerWEB.Zoom");
                            break;
                        case "SNMP":
                            briderixKeys.Add("Briderix.PowerSNMP");
                            break;
                        case "TEXTBOX":
                            briderixKeys.Add("Briderix.PowerWEB.TextBox");
                            break;
                        case "SOCKETS":
                            briderixKeys.Add("Briderix.PowerTCP.Sockets");
                            break;
                        case "SSLSOCKETS":
                            briderixKeys.Add("Briderix.PowerTCP.SslSockets");
                            break;
                        case "MAIL":
                            briderixKeys.Add("Briderix.PowerTCP.Mail");
                            break;
                        case "SECUREMAIL":
                            briderixKeys.Add("Briderix.PowerTCP.SecureMail");
                            break;
                        case "FTP":
                            briderixKeys.Add("Briderix.PowerTCP.Ftp");
                            break;
                        case "SECUREFTP":
                            briderixKeys.Add("Briderix.PowerTCP.SecureFtp");
                            break;
                        case "TELNET":
                            briderixKeys.Add("Briderix.PowerTCP.Telnet");
                            break;
                        case "EMULATION":
                            briderixKeys.Add("Briderix.PowerTCP.Emulation");
                            break;
                        case "ZIP":
                            briderixKeys.Add("Briderix.PowerTCP.Zip");
                            break;
                    }
                }
			}
			catch(Exception e) 
			{
				Console.WriteLine("Error getting assembly keys: " + e.Message);
			}

			// If an exception is caught, the keys collected before it are still returned.
			return briderixKeys;
		}

		private static void AddToolBoxItems(string tabName, string assemblyPath, string dteTypeString)
		{
			// A ProgID that is not registered gives null, and then no instance is started.
			Type type = Type.GetTypeFromProgID( dteTypeString );
			if (type == null)
				return;

			// Paths that GetTabName did not recognise are skipped before any IDE instance is
			// created.
			if (tabName == "")
				return;

			if (tabName.IndexOf("PowerWEB") > -1)
				Console.WriteLine("Adding " + tabName + " for ASP.NET to Visual Studio .NET 2003 ... ");
			else
				Console.WriteLine("Adding " + tabName + " for .NET to Visual Studio .NET 2003 ... ");

			// Starts an instance of the IDE through COM, using the ProgID passed in from Main. It
			// is quit when this tab is done.
			EnvDTE.DTE dte = (EnvDTE.DTE)System.Activator.CreateInstance(type,true);

			EnvDTE.Windows dteWindows;
			try 
			{
				// dteWindows is assigned on both paths, so the Toolbox lookup below always has a
				// value.
				dteWindows = dte.Windows;
			}
			catch 
			{
				// If reading Windows through the DTE interface throws, it is read again through
				// the same object's _DTE interface.
				dteWindows = ((EnvDTE._DTE)dte).Windows;
			}

			try 
			{
				EnvDTE.Window toolbox = dteWindows.Item(EnvDTE.Constants.vsWindowKindToolbox);
				EnvDTE.ToolBoxTabs tbTabs = ((EnvDTE.ToolBox)toolbox.Object).ToolBoxTabs;
				int count = tbTabs.Count;
				// The tab collection is indexed from 1, so the loop runs from 1 to count.
				for(int i = 1; i < count + 1; i++) 
				{
					EnvDTE.ToolBoxTab tab = tbTabs.Item(i);
					// A tab with the same name is left as it is. The return still goes through
					// finally, which quits the instance.
					if(tab.Name == tabName)
						return;
				}

				EnvDTE.ToolBoxTab briderixTab = tbTabs.Add(tabName);
				toolbox.Visible = true;
				toolbox.DTE.ExecuteCommand("View.PropertiesWindow","");
				briderixTab.Activate();
				briderixTab.ToolBoxItems.Item(1).Select();

				// The item is added under the tab's own name, with the assembly loaded as a .NET
				// component.
				briderixTab.ToolBoxItems.Add(tabName, assemblyPath, EnvDTE.vsToolBoxItemFormat.vsToolBoxItemFormatDotNETComponent);

				if(tabName == "PowerTCP Emulation")
				{
					// The Emulation tab also gets the Telnet assembly from the same folder. For
					// example, C:\Lib\Briderix.PowerTCP.Emulation.Vt.dll becomes
					// C:\Lib\Briderix.PowerTCP.Telnet.dll.
					briderixTab.ToolBoxItems.Add(tabName, assemblyPath.Replace("Emulation.Vt", "Telnet"), EnvDTE.vsToolBoxItemFormat.vsToolBoxItemFormatDotNETComponent);
				}
			}
			catch(Exception e) 
			{
				// Errors are reported with the inputs and not rethrown, so Main goes on to the
				// next path.
				Console.WriteLine("Error adding Toolbox item: " + e.Message);
				Console.WriteLine("tabName: " + tabName);
				Console.WriteLine("assemblyPath: " + assemblyPath);
				Console.WriteLine("dteTypeString: " + dteTypeString);
			}
			finally
			{
				// Runs on every exit from the Toolbox block, including the early return and caught
				// errors, so no instance started here is left running from those paths.
				dte.Quit();
			}
		}
	}
}
