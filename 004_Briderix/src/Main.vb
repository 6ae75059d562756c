' Sets up, or takes down, sample web folders and registrations for one product per run, steered by
' slash-separated switches on the command line. Main parses the switches into an action, a product
' code, an install folder, language flags and a hive flag, then runs one action and exits. Install
' runs the trial check in SetTrials, copies shared sample assets from each CSharp sample tree into
' sibling trees through XCopy and GetAllFiles, and registers IIS virtual directories for the
' chosen languages. Uninstall removes those directories, reads the install folder back from the
' registry through GetInstallDir, deletes the copied folders with Deltree and removes the
' product's toolbox tab through EnvDTE. Errors are caught near where they occur and passed to
' ShowError, which shows them only when the module-level Verbose flag is on, so a step that fails
' inside its own Try does not stop the steps after it.
Imports System.IO
Imports Microsoft.Win32
Imports EnvDTE

''' <summary>
''' Module members live for the whole run; Verbose and LogFileName are the only state kept between
''' calls.
''' </summary>
Module Main
    ''' <summary>
    ''' Set by reading the registry while the module initializes, before Main runs; while GetVerbose
    ''' itself runs this field still holds False, so an error raised there is not shown. When True
    ''' it enables the editable command-line prompt in Main and the message boxes in ShowError.
    ''' </summary>
    Private Verbose As Boolean = GetVerbose()
    ''' <summary>
    ''' WriteToLog does nothing while this holds an empty string; a file path has to be assigned
    ''' here before any log line is written.
    ''' </summary>
    Private LogFileName As String = ""

    ''' <summary>
    ''' The single-threaded apartment suits the message boxes and the COM calls into Visual Studio
    ''' that are made later on this thread.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()
        ' The outer Try sends any exception not caught lower down to ShowError instead of ending
        ' the process with an unhandled error, and the program still reaches Application.Exit
        ' below.
        Try
            'START WITH SOME DEFAULT VALUES...
            Dim CmdLine As String = Interaction.Command()
            ' With these defaults, a command line with no usable /a switch leaves Action empty,
            ' the Select Case below matches nothing and the program just exits; the language flags
            ' start False, so no virtual directory is made unless /vb 1 or /cs 1 is given.
            Dim Action As String = ""
            Dim Product As String = ""
            Dim InstallDir As String = ""
            Dim CSharpInstall As Boolean = False
            Dim VBInstall As Boolean = False
            Dim JSharpInstall As Boolean = False
            Dim IsTrial As Boolean = False
            ' Stays True unless a /cu switch appears; it is only handed on to SetTrials for the
            ' registration object.
            Dim LocalMachine As Boolean = True
            ' In verbose mode the raw command line is shown in an editable box so the switches can
            ' be changed before parsing; whatever the box returns replaces it, and Cancel returns
            ' an empty string, which leaves nothing to parse.
            If (Verbose = True) Then
                CmdLine = InputBox("Command Line", "Command Line", CmdLine)
            End If
            '/l <program> (program to setup paths for: bin\)
            '/a INSTALL <product> <install dir>
            '/a UNINSTALL <product>
            Dim arguments() As String = Split(CmdLine, "/")
            ' Temp holds one switch at a time, trimmed of the spaces left by the split on "/". For
            ' example "/a INSTALL abc C:\P /cs 1" gives the pieces "", "a INSTALL abc C:\P " and
            ' "cs 1"; the empty first piece matches no branch, and a folder path containing "/"
            ' would be cut at that character.
            Dim Temp As String
            ' Switches are read left to right and later ones overwrite what earlier ones set.
            For Each argument As String In arguments
                Temp = argument
                Temp = Temp.Trim
                ' This test and the "a ", "vb" and "cs" prefix tests are exact and case-sensitive;
                ' only the TRIAL test ignores case.
                If Temp = "cu" Then
                    LocalMachine = False
                ElseIf Temp.StartsWith("a ") Then
                    Try
                        ' The verb is the second space-separated word, upper-cased, so INSTALL,
                        ' install and Install all match; the limit of 3 pieces keeps the rest of
                        ' the switch together.
                        Select Case Temp.Split(" ".ToCharArray, 3)(1).ToUpper.Trim
                            ' Cleanup, install and launch take the folder as everything after the
                            ' third space, since the limit of 4 pieces keeps spaces inside the
                            ' path: "a INSTALL abc C:\Program Files\X" gives InstallDir
                            ' "C:\Program Files\X".
                            Case "CLEANUP" : Action = "CLEANUP" : InstallDir = Temp.Split(" ".ToCharArray, 4)(3).Trim
                            Case "INSTALL" : Action = "INSTALL" : InstallDir = Temp.Split(" ".ToCharArray, 4)(3).Trim
                            ' Uninstall takes no folder here; the product branches below read it
                            ' back from the registry.
                            Case "UNINSTALL" : Action = "UNINSTALL"
                            Case "LAUNCH" : Action = "LAUNCH" : InstallDir = Temp.Split(" ".ToCharArray, 4)(3).Trim
                        End Select
                        ' The product code is the third word, upper-cased so it matches the
                        ' upper-case literals in the branches below; an unrecognised verb still
                        ' sets Product but leaves Action as it was.
                        Product = Temp.Split(" ".ToCharArray, 4)(2).ToUpper.Trim
                        ' The trailing backslash lets every later path be built by plain
                        ' concatenation such as InstallDir & "Samples\..."; for uninstall the
                        ' empty folder becomes "\" until a branch replaces it.
                        If (Not InstallDir.EndsWith("\")) Then InstallDir &= "\"
                    Catch ex As Exception
                        ' A switch with too few words, such as "a INSTALL abc" with no folder,
                        ' throws when an index past the end is read; clearing Action and Product
                        ' makes that switch do nothing, though InstallDir keeps any earlier value.
                        Call ShowError(ex, "Main1")
                        Action = ""
                        Product = ""
                    End Try
                ElseIf Temp.StartsWith("vb") Then
                    Try
                        ' "vb 1" and "vb1" both turn the flag on, since the text after the first
                        ' two characters is trimmed and compared with "1"; any other value leaves
                        ' the flag as it was.
                        If (Temp.Substring(2).Trim = "1") Then VBInstall = True
                    Catch ex As Exception
                        Call ShowError(ex, "Main3")
                        VBInstall = False
                    End Try
                ElseIf Temp.StartsWith("cs") Then
                    Try
                        ' Parsed the same way as the vb switch: "cs 1" or "cs1" turns it on.
                        If (Temp.Substring(2).Trim = "1") Then CSharpInstall = True
                    Catch ex As Exception
                        Call ShowError(ex, "Main4")
                        CSharpInstall = False
                    End Try
                ElseIf Temp.ToUpper = "TRIAL" Then
                    ' Compared after upper-casing, so "trial" also counts; the flag only affects
                    ' the expiry check in SetTrials.
                    IsTrial = True
                End If
            Next
            ' Only CLEANUP, INSTALL and UNINSTALL have branches; any other Action value, including
            ' empty, falls straight through to the exit.
            Select Case Action
                Case "CLEANUP"
                    ' Deletes the bin\temp folder under the command-line install folder, read-only
                    ' files included; a missing folder is skipped.
                    Call Deltree(InstallDir & "bin\temp")
                ' SetTrials runs first and whatever it reports does not stop the install: every
                ' step after it runs regardless.
                Case "INSTALL"
                    'SET THE REGISTRY VALUES AND CREATE THE VIRTUAL DIRECTORIES...
                    Call SetTrials(Product, LocalMachine, IsTrial)
                    'LIVECONTROLS - DEFAULT.ASPX
                    'ZOOM - WEBFORM1.ASPX
                    Call WriteToLog("")
                    ' These header lines only reach a file when LogFileName is set; otherwise each
                    ' call returns at once.
                    Call WriteToLog("-----------------------------------------------------")
                    Call WriteToLog("Installation Started: " & Now.ToShortDateString & " " & Now.ToLongTimeString)
                    Call WriteToLog("")
                    Call WriteToLog("Product=" & Product)
                    Call WriteToLog("Action=" & Action)
                    ' Each sample tree keeps its shared assets in one CSharp folder; XCopy fills
                    ' the matching VB and newer-tree folders from it and never overwrites a file
                    ' already there, so a repeat install leaves earlier copies as they are.
                    If (Product = "ZOOM") Then
                        'COPY VS2002 AND VS2005 SAMPLE FILES INTO MISSING DIRECTORIES...
                        Call XCopy(InstallDir & "Samples\ZoomConfigurator\VS2002\CSharp\images", InstallDir & "Samples\ZoomConfigurator\VS2002\VB\images")
                        Call XCopy(InstallDir & "Samples\ZoomConfigurator\VS2002\CSharp\style", InstallDir & "Samples\ZoomConfigurator\VS2002\VB\style")
                        Call XCopy(InstallDir & "Samples\ZoomConfigurator\VS2002\CSharp\images", InstallDir & "Samples\ZoomConfigurator\VS2005\VB\images")
                        Call XCopy(InstallDir & "Samples\ZoomConfigurator\VS2002\CSharp\style", InstallDir & "Samples\ZoomConfigurator\VS2005\VB\style")
                        Call XCopy(InstallDir & "Samples\ZoomConfigurator\VS2002\CSharp\images", InstallDir & "Samples\ZoomConfigurator\VS2005\CSharp\images")
                        Call XCopy(InstallDir & "Samples\ZoomConfigurator\VS2002\CSharp\style", InstallDir & "Samples\ZoomConfigurator\VS2005\CSharp\style")
                        Call XCopy(InstallDir & "Samples\ZoomPointsOfInterest\VS2002\CSharp\images", InstallDir & "Samples\ZoomPointsOfInterest\VS2002\VB\images")
                        Call XCopy(InstallDir & "Samples\ZoomPointsOfInterest\VS2002\CSharp\style", InstallDir & "Samples\ZoomPointsOfInterest\VS2002\VB\style")
                        Call XCopy(InstallDir & "Samples\ZoomPointsOfInterest\VS2002\CSharp\images", InstallDir & "Samples\ZoomPointsOfInterest\VS2005\VB\images")
                        Call XCopy(InstallDir & "Samples\ZoomPointsOfInterest\VS2002\CSharp\style", InstallDir & "Samples\ZoomPointsOfInterest\VS2005\VB\style")
                        Call XCopy(InstallDir & "Samples\ZoomPointsOfInterest\VS2002\CSharp\images", InstallDir & "Samples\ZoomPointsOfInterest\VS2005\CSharp\images")
                        Call XCopy(InstallDir & "Samples\ZoomPointsOfInterest\VS2002\CSharp\style", InstallDir & "Samples\ZoomPointsOfInterest\VS2005\CSharp\style")
                        Call XCopy(InstallDir & "Samples\ZoomShop\VS2002\CSharp\images", InstallDir & "Samples\ZoomShop\VS2002\VB\images")
                        Call XCopy(InstallDir & "Samples\ZoomShop\VS2002\CSharp\style", InstallDir & "Samples\ZoomShop\VS2002\VB\style")
                        Call XCopy(InstallDir & "Samples\ZoomShop\VS2002\CSharp\images", InstallDir & "Samples\ZoomShop\VS2005\VB\images")
                        Call XCopy(InstallDir & "Samples\ZoomShop\VS2002\CSharp\style", InstallDir & "Samples\ZoomShop\VS2005\VB\style")
                        Call XCopy(InstallDir & "Samples\ZoomShop\VS2002\CSharp\images", InstallDir & "Samples\ZoomShop\VS2005\CSharp\images")
                        Call XCopy(InstallDir & "Samples\ZoomShop\VS2002\CSharp\style", InstallDir & "Samples\ZoomShop\VS2005\CSharp\style")
                        'CREATE THE VIRTUAL DIRECTORY...
                        If CSharpInstall Then
                            ' Virtual directories are created per language flag; each call passes
                            ' the directory name, the physical sample folder, a flag and the page
                            ' file name, and the VB and CSharp names differ so both can exist
                            ' together.
                            IISVirtualDir.CreateVirtualDirectory("PowerWEB_Zoom_Config_CSharp", InstallDir & "Samples\ZoomConfigurator\VS2002\CSharp", True, "WebForm1.aspx")
                            Call IISVirtualDir.CreateVirtualDirectory("PowerWEB_Zoom_POI_CSharp", InstallDir & "Samples\ZoomPointsOfInterest\VS2002\CSharp", True, "WebForm1.aspx")
                            Call IISVirtualDir.CreateVirtualDirectory("PowerWEB_Zoom_Shop_CSharp", InstallDir & "Samples\ZoomShop\VS2002\CSharp", True, "WebForm1.aspx")
                        End If
                        If VBInstall Then
                            IISVirtualDir.CreateVirtualDirectory("PowerWEB_Zoom_Config_VB", InstallDir & "Samples\ZoomConfigurator\VS2002\VB", True, "WebForm1.aspx")
                            Call IISVirtualDir.CreateVirtualDirectory("PowerWEB_Zoom_POI_VB", InstallDir & "Samples\ZoomPointsOfInterest\VS2002\VB", True, "WebForm1.aspx")
                            Call IISVirtualDir.CreateVirtualDirectory("PowerWEB_Zoom_Shop_VB", InstallDir & "Samples\ZoomShop\VS2002\VB", True, "WebForm1.aspx")
                        End If
                        ' Runs after the copies, deleting two files from the Bin folder of the
                        ' install.
                        Call RemoveUnneededFiles(InstallDir)
                    ElseIf (Product = "LIVECONTROLS") Then
                        'COPY VS2002 AND VS2005 SAMPLE FILES INTO MISSING DIRECTORIES...
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\images", InstallDir & "Samples\DotNetNuke\LiveControls.SlideShowCS\images")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\slides", InstallDir & "Samples\DotNetNuke\LiveControls.SlideShowCS\slides")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\images", InstallDir & "Samples\DotNetNuke\LiveControls.SlideShowVB\images")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\slides", InstallDir & "Samples\DotNetNuke\LiveControls.SlideShowVB\slides")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\sounds", InstallDir & "Samples\VS2005\CSharp\sounds")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\images", InstallDir & "Samples\VS2005\CSharp\images")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\slides", InstallDir & "Samples\VS2005\CSharp\slides")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\sounds", InstallDir & "Samples\VS2002\VB\sounds")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\images", InstallDir & "Samples\VS2002\VB\images")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\slides", InstallDir & "Samples\VS2002\VB\slides")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\sounds", InstallDir & "Samples\VS2005\VB\sounds")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\images", InstallDir & "Samples\VS2005\VB\images")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\slides", InstallDir & "Samples\VS2005\VB\slides")
                        Call XCopy(InstallDir & "Samples\VS2002\LiveTutorial\data", InstallDir & "Samples\VS2005\LiveTutorial\data")
                        Call XCopy(InstallDir & "Samples\VS2002\LiveTutorial\images", InstallDir & "Samples\VS2005\LiveTutorial\images")
                        Call XCopy(InstallDir & "Samples\VS2002\LiveTutorial\sounds", InstallDir & "Samples\VS2005\LiveTutorial\sounds")
                        ' The control assembly is copied from Bin into the Bin folder of each
                        ' newer sample tree; the uninstall branch removes those Bin folders whole.
                        Call SharedFunctions.CopyFile(InstallDir & "Bin\Briderix.PowerWEB.LiveControls.dll", InstallDir & "Samples\VS2005\CSharp\Bin\Briderix.PowerWEB.LiveControls.dll", False)
                        Call SharedFunctions.CopyFile(InstallDir & "Bin\Briderix.PowerWEB.LiveControls.dll", InstallDir & "Samples\VS2005\VB\Bin\Briderix.PowerWEB.LiveControls.dll", False)
                        Call SharedFunctions.CopyFile(InstallDir & "Bin\Briderix.PowerWEB.LiveControls.dll", InstallDir & "Samples\VS2005\LiveTutorial\Bin\Briderix.PowerWEB.LiveControls.dll", False)
                        Call SharedFunctions.CopyFile(InstallDir & "Bin\imagelabelcontrol.dll", InstallDir & "Samples\VS2005\LiveTutorial\Bin\imagelabelcontrol.dll", False)

                        'CREATE THE VIRTUAL DIRECTORY...
                        If VBInstall Then
                            IISVirtualDir.CreateVirtualDirectory("PowerWEB_LiveControls_VB", InstallDir & "Samples\VS2002\VB", True, "default.aspx")
                        End If
                        If CSharpInstall Then
                            ' The CSharp flag creates three directories here, two of them for
                            ' samples that have no VB directory in this branch.
                            IISVirtualDir.CreateVirtualDirectory("PowerWEB_LiveControls_LiveSudoku", InstallDir & "Samples\VS2002\LiveSudoku", True, "default.aspx")
                            Call IISVirtualDir.CreateVirtualDirectory("PowerWEB_LiveControls_CSharp", InstallDir & "Samples\VS2002\CSharp", True, "default.aspx")
                            Call IISVirtualDir.CreateVirtualDirectory("PowerWEB_LiveControls_LiveTutorial", InstallDir & "Samples\VS2002\LiveTutorial", True, "default.aspx")
                        End If
                        If (VBInstall Or CSharpInstall Or JSharpInstall) Then
                        End If
                        ' Removes the same two Bin files as the previous branch.
                        Call RemoveUnneededFiles(InstallDir)
                    ElseIf (Product = "TEXTBOX") Then
                        'COPY VS2002 AND VS2005 SAMPLE FILES INTO MISSING DIRECTORIES...
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\icons", InstallDir & "Samples\VS2002\VB\icons")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\images", InstallDir & "Samples\VS2002\VB\images")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\slidepieces", InstallDir & "Samples\VS2002\VB\slidepieces")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\icons", InstallDir & "Samples\VS2005\CSharp\icons")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\images", InstallDir & "Samples\VS2005\CSharp\images")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\slidepieces", InstallDir & "Samples\VS2005\CSharp\slidepieces")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\icons", InstallDir & "Samples\VS2005\VB\icons")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\images", InstallDir & "Samples\VS2005\VB\images")
                        Call XCopy(InstallDir & "Samples\VS2002\CSharp\slidepieces", InstallDir & "Samples\VS2005\VB\slidepieces")
                        Call SharedFunctions.CopyFile(InstallDir & "Bin\Briderix.PowerWEB.TextBox.dll", InstallDir & "Samples\VS2005\CSharp\Bin\Briderix.PowerWEB.TextBox.dll", True)
                        Call SharedFunctions.CopyFile(InstallDir & "Bin\Briderix.PowerWEB.TextBox.dll", InstallDir & "Samples\VS2005\VB\Bin\Briderix.PowerWEB.TextBox.dll", True)
                        'CREATE THE VIRTUAL DIRECTORY...
                        If VBInstall Then
                            IISVirtualDir.CreateVirtualDirectory("PowerWEB_TextBox_VB", InstallDir & "Samples\VS2002\VB", True, "default.aspx")
                        End If
                        If CSharpInstall Then
                            IISVirtualDir.CreateVirtualDirectory("PowerWEB_TextBox_CSharp", InstallDir & "Samples\VS2002\CSharp", True, "default.aspx")
                        End If
                        ' The shared Common folder gets its own directory, with False as the flag
                        ' argument, whenever any language flag is set.
                        If (VBInstall Or CSharpInstall Or JSharpInstall) Then
                            IISVirtualDir.CreateVirtualDirectory("PowerWEB_TextBox_Common", InstallDir & "Common", False, "default.aspx")
                        End If
                        ' Runs last so the news items land in sample folders that already exist;
                        ' each of the four files is written in its own Try.
                        Call CreateSampleNewsItems(InstallDir)
                    ElseIf (Product = "SNMP") Then
                        ' For this and the following products nothing is copied; only one or two
                        ' virtual directories per language flag are created. A product code with
                        ' no branch here still gets the SetTrials call above and nothing more.
                        If VBInstall Then IISVirtualDir.CreateVirtualDirectory("PowerSNMP_Manager_VBASP", InstallDir & "Samples\Manager\VBASP", True, "default.aspx")
                        If CSharpInstall Then IISVirtualDir.CreateVirtualDirectory("PowerSNMP_Manager_CSharpASP", InstallDir & "Samples\Manager\CSharpASP", True, "default.aspx")
                    ElseIf (Product = "FTP") Then
                        ' The FTP samples point the directory at a login page rather than a
                        ' default page.
                        If VBInstall Then IISVirtualDir.CreateVirtualDirectory("PowerTCP_FTPClient_VB", InstallDir & "Samples\VB ASP.NET\ListView", True, "Login.aspx")
                        If CSharpInstall Then IISVirtualDir.CreateVirtualDirectory("PowerTCP_FTPClient_CSharp", InstallDir & "Samples\CSharp ASP.NET\ListView", True, "Login.aspx")
                    ElseIf (Product = "SECUREFTP") Then
                        If VBInstall Then IISVirtualDir.CreateVirtualDirectory("PowerTCP_SecureFTPClient_VB", InstallDir & "Samples\VB ASP.NET\ListView", True, "Login.aspx")
                        If CSharpInstall Then IISVirtualDir.CreateVirtualDirectory("PowerTCP_SecureFTPClient_CSharp", InstallDir & "Samples\CSharp ASP.NET\ListView", True, "Login.aspx")
                    ElseIf (Product = "SSLSOCKETS") Then
                        ' This branch and the SOCKETS branch below create directories with the
                        ' same names, so the two products share them and uninstalling either one
                        ' removes them.
                        If VBInstall Then IISVirtualDir.CreateVirtualDirectory("PowerTCP_StockQuote_VB", InstallDir & "Samples\VB ASP.NET\TcpStockQuote", True, "default.aspx")
                        If CSharpInstall Then
                            IISVirtualDir.CreateVirtualDirectory("PowerTCP_NetUtil_CSharp", InstallDir & "Samples\CSharp ASP.NET\NetworkUtilities", True, "default.aspx")
                            IISVirtualDir.CreateVirtualDirectory("PowerTCP_CryptDecrypt_CSharp", InstallDir & "Samples\CSharp ASP.NET\CryptDecrypt", True, "default.aspx")
                        End If
                    ElseIf (Product = "SOCKETS") Then
                        If VBInstall Then IISVirtualDir.CreateVirtualDirectory("PowerTCP_StockQuote_VB", InstallDir & "Samples\VB ASP.NET\TcpStockQuote", True, "default.aspx")
                        If CSharpInstall Then IISVirtualDir.CreateVirtualDirectory("PowerTCP_NetUtil_CSharp", InstallDir & "Samples\CSharp ASP.NET\NetworkUtilities", True, "default.aspx")
                    ElseIf (Product = "TELNET") Then
                        If VBInstall Then IISVirtualDir.CreateVirtualDirectory("PowerTCP_AutoLogin_VB", InstallDir & "Samples\VB ASP.NET\AutoLogin", True, "default.aspx")
                    ElseIf (Product = "MAIL") Then
                        If VBInstall Then
                            Call IISVirtualDir.CreateVirtualDirectory("PowerTCP_ImapClient_VB", InstallDir & "Samples\VB ASP.NET\Imap Client", True, "default.aspx")
                            Call IISVirtualDir.CreateVirtualDirectory("PowerTCP_SmtpClient_VB", InstallDir & "Samples\VB ASP.NET\Smtp Client", True, "SmtpClient.aspx")
                        End If
                        If CSharpInstall Then
                            Call IISVirtualDir.CreateVirtualDirectory("PowerTCP_PopClient_CSharp", InstallDir & "Samples\CSharp ASP.NET\Pop Client", True, "default.aspx")
                        End If
                    ElseIf (Product = "SECUREMAIL") Then
                        If VBInstall Then
                            Call IISVirtualDir.CreateVirtualDirectory("PowerTCP_SecureImapClient_VB", InstallDir & "Samples\VB ASP.NET\Imap Client", True, "default.aspx")
                            Call IISVirtualDir.CreateVirtualDirectory("PowerTCP_SecureSmtpClient_VB", InstallDir & "Samples\VB ASP.NET\Smtp Client", True, "SmtpClient.aspx")
                        End If
                        If CSharpInstall Then
                            Call IISVirtualDir.CreateVirtualDirectory("PowerTCP_SecurePopClient_CSharp", InstallDir & "Samples\CSharp ASP.NET\Pop Client", True, "default.aspx")
                        End If
                    ElseIf (Product = "EMULATION") Then
                        'IN THE BACK OF THE MANUAL: PowerTCP_AutoLogin_CSharp????  doesn't exist...
                        If VBInstall Then
                            Call IISVirtualDir.CreateVirtualDirectory("PowerTCP_Emulation_Scrape_VB", InstallDir & "Samples\VB ASP.NET\Scrape", True, "default.aspx")
                        End If
                        If CSharpInstall Then
                            Call IISVirtualDir.CreateVirtualDirectory("PowerTCP_Emulation_Scrape_CSharp", InstallDir & "Samples\CSharp ASP.NET\Scrape", True, "default.aspx")
                        End If
                    ElseIf (Product = "ZIP") Then
                        If VBInstall Then
                            Call IISVirtualDir.CreateVirtualDirectory("PowerTCP_Zip_WebArchive_VB", InstallDir & "Samples\VB ASP.NET\WebArchive", True, "default.aspx")
                        End If
                        If CSharpInstall Then
                            Call IISVirtualDir.CreateVirtualDirectory("PowerTCP_Zip_WebArchive_CSharp", InstallDir & "Samples\CSharp ASP.NET\WebArchive", True, "default.aspx")
                        End If
                    End If
                ' Uninstall removes the directories for both languages without checking which ones
                ' install created, then, for the three products that copied assets, deletes the
                ' copied folders and finally removes the toolbox tab.
                Case "UNINSTALL"
                    If (Product = "ZOOM") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_Zoom_Config_CSharp")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_Zoom_Config_VB")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_Zoom_POI_CSharp")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_Zoom_POI_VB")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_Zoom_Shop_CSharp")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_Zoom_Shop_VB")
                        ' The uninstall command line carries no folder, so it is read back from
                        ' the registry; if the lookup fails it returns "", the Deltree paths below
                        ' become relative to the current directory, and Deltree skips any that
                        ' don't exist.
                        InstallDir = GetInstallDir("ZOOM")
                        Call Deltree(InstallDir & "Samples\ZoomConfigurator\VS2002\VB\images")
                        Call Deltree(InstallDir & "Samples\ZoomConfigurator\VS2002\VB\style")
                        Call Deltree(InstallDir & "Samples\ZoomConfigurator\VS2005\VB\images")
                        Call Deltree(InstallDir & "Samples\ZoomConfigurator\VS2005\VB\style")
                        Call Deltree(InstallDir & "Samples\ZoomConfigurator\VS2005\CSharp\images")
                        Call Deltree(InstallDir & "Samples\ZoomConfigurator\VS2005\CSharp\style")
                        Call Deltree(InstallDir & "Samples\ZoomPointsOfInterest\VS2002\VB\images")
                        Call Deltree(InstallDir & "Samples\ZoomPointsOfInterest\VS2002\VB\style")
                        Call Deltree(InstallDir & "Samples\ZoomPointsOfInterest\VS2005\VB\images")
                        Call Deltree(InstallDir & "Samples\ZoomPointsOfInterest\VS2005\VB\style")
                        Call Deltree(InstallDir & "Samples\ZoomPointsOfInterest\VS2005\CSharp\images")
                        Call Deltree(InstallDir & "Samples\ZoomPointsOfInterest\VS2005\CSharp\style")
                        Call Deltree(InstallDir & "Samples\ZoomShop\VS2002\VB\images")
                        Call Deltree(InstallDir & "Samples\ZoomShop\VS2002\VB\style")
                        Call Deltree(InstallDir & "Samples\ZoomShop\VS2005\VB\images")
                        Call Deltree(InstallDir & "Samples\ZoomShop\VS2005\VB\style")
                        Call Deltree(InstallDir & "Samples\ZoomShop\VS2005\CSharp\images")
                        Call Deltree(InstallDir & "Samples\ZoomShop\VS2005\CSharp\style")
                        ' Removes the product's toolbox tab from each Visual Studio instance it
                        ' can start; failures are shown only in verbose mode.
                        Call DeleteToolBoxTabs("PowerWEB Zoom")
                    ElseIf (Product = "LIVECONTROLS") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_LiveControls_VB")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_LiveControls_CSharp")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_LiveControls_LiveSudoku")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_LiveControls_LiveTutorial")
                        ' Same registry lookup as above, for this product's key.
                        InstallDir = GetInstallDir("LIVECONTROLS")
                        Call Deltree(InstallDir & "Samples\DotNetNuke\LiveControls.SlideShowCS\images")
                        Call Deltree(InstallDir & "Samples\DotNetNuke\LiveControls.SlideShowCS\slides")
                        Call Deltree(InstallDir & "Samples\DotNetNuke\LiveControls.SlideShowVB\images")
                        Call Deltree(InstallDir & "Samples\DotNetNuke\LiveControls.SlideShowVB\slides")
                        Call Deltree(InstallDir & "Samples\VS2005\CSharp\sounds")
                        Call Deltree(InstallDir & "Samples\VS2005\CSharp\images")
                        Call Deltree(InstallDir & "Samples\VS2005\CSharp\slides")
                        Call Deltree(InstallDir & "Samples\VS2002\VB\sounds")
                        Call Deltree(InstallDir & "Samples\VS2002\VB\images")
                        Call Deltree(InstallDir & "Samples\VS2002\VB\slides")
                        Call Deltree(InstallDir & "Samples\VS2005\VB\sounds")
                        Call Deltree(InstallDir & "Samples\VS2005\VB\images")
                        Call Deltree(InstallDir & "Samples\VS2005\VB\slides")
                        Call Deltree(InstallDir & "Samples\VS2005\LiveTutorial\data")
                        Call Deltree(InstallDir & "Samples\VS2005\LiveTutorial\images")
                        Call Deltree(InstallDir & "Samples\VS2005\LiveTutorial\sounds")
                        Call Deltree(InstallDir & "Samples\VS2005\CSharp\Bin")
                        Call Deltree(InstallDir & "Samples\VS2005\VB\Bin")
                        Call Deltree(InstallDir & "Samples\VS2005\LiveTutorial\Bin")
                        Call DeleteToolBoxTabs("PowerWEB LiveControls")
                    ElseIf (Product = "TEXTBOX") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_TextBox_VB")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_TextBox_CSharp")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerWEB_TextBox_Common")
                        ' Same registry lookup as above; besides the copied folders, this branch
                        ' also deletes the CSharp folders that served as copy sources.
                        InstallDir = GetInstallDir("TEXTBOX")
                        Call Deltree(InstallDir & "Samples\VS2005\CSharp\icons")
                        Call Deltree(InstallDir & "Samples\VS2005\CSharp\images")
                        Call Deltree(InstallDir & "Samples\VS2005\CSharp\slidepieces")
                        Call Deltree(InstallDir & "Samples\VS2005\VB\icons")
                        Call Deltree(InstallDir & "Samples\VS2005\VB\images")
                        Call Deltree(InstallDir & "Samples\VS2005\VB\slidepieces")
                        Call Deltree(InstallDir & "Samples\VS2002\CSharp\icons")
                        Call Deltree(InstallDir & "Samples\VS2002\CSharp\images")
                        Call Deltree(InstallDir & "Samples\VS2002\CSharp\slidepieces")
                        Call Deltree(InstallDir & "Samples\VS2002\VB\icons")
                        Call Deltree(InstallDir & "Samples\VS2002\VB\images")
                        Call Deltree(InstallDir & "Samples\VS2002\VB\slidepieces")
                        Call Deltree(InstallDir & "Samples\VS2005\CSharp\Bin")
                        Call Deltree(InstallDir & "Samples\VS2005\VB\Bin")
                        ' The news item files sit directly in the sample folders, outside every
                        ' folder deleted above, so they are removed separately.
                        Call DeleteSampleNewsItems()
                        Call DeleteToolBoxTabs("PowerWEB TextBox")
                    ElseIf (Product = "FTP") Then
                        ' Products with no copied assets only remove their virtual directories and
                        ' toolbox tab.
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_FTPClient_CSharp")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_FTPClient_VB")
                        Call DeleteToolBoxTabs("PowerTCP FTP")
                    ElseIf (Product = "SECUREFTP") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_SecureFTPClient_CSharp")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_SecureFTPClient_VB")
                        Call DeleteToolBoxTabs("PowerTCP Secure FTP")
                    ElseIf (Product = "SNMP") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerSNMP_Manager_VBASP")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerSNMP_Manager_CSharpASP")
                        Call DeleteToolBoxTabs("PowerSNMP")
                    ElseIf (Product = "SSLSOCKETS") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_StockQuote_VB")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_NetUtil_CSharp")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_CryptDecrypt_CSharp")
                        Call DeleteToolBoxTabs("PowerTCP SSL Sockets")
                    ElseIf (Product = "SOCKETS") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_StockQuote_VB")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_NetUtil_CSharp")
                        Call DeleteToolBoxTabs("PowerTCP Sockets")
                    ElseIf (Product = "TELNET") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_AutoLogin_VB")
                        Call DeleteToolBoxTabs("PowerTCP Telnet")
                    ElseIf (Product = "MAIL") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_ImapClient_VB")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_PopClient_CSharp")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_SmtpClient_VB")
                        Call DeleteToolBoxTabs("PowerTCP Mail")
                    ElseIf (Product = "SECUREMAIL") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_SecureImapClient_VB")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_SecurePopClient_CSharp")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_SecureSmtpClient_VB")
                        Call DeleteToolBoxTabs("PowerTCP Secure Mail")
                    ElseIf (Product = "EMULATION") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_Emulation_Scrape_VB")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_Emulation_Scrape_CSharp")
                        Call DeleteToolBoxTabs("PowerTCP Emulation")
                    ElseIf (Product = "ZIP") Then
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_Zip_WebArchive_VB")
                        Call IISVirtualDir.RemoveVirtualDirectory("PowerTCP_Zip_WebArchive_CSharp")
                        Call DeleteToolBoxTabs("PowerTCP Zip Compression")
                    End If
            End Select
        Catch ex As Exception
            ' Reached only for exceptions that escape the inner handlers, such as one thrown from
            ' a call with no Try of its own; the remaining steps of that action are then skipped.
            Call ShowError(ex, "Main6")
        End Try
        Try
            ' Main returns right after this in any case, which ends the program.
            Application.Exit()
        Catch ex As Exception
            Call ShowError(ex, "Main7")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a folder and everything below it. Every file is first reset to Normal attributes
    ''' because a recursive Directory.Delete fails on read-only files; any error goes to ShowError
    ''' and may leave the folder partly deleted.
    ''' </summary>
    Private Sub Deltree(ByVal source As String)
        Dim Filename As String
        Dim FileList As ArrayList
        Try
            ' A missing folder is a no-op; without this check GetAllFiles would throw on it.
            If Not Directory.Exists(source) Then Exit Sub
            '███████████████████████████████████████████████████████████████████
            'SET ALL FILES TO NORMAL THEN DELETE...
            '███████████████████████████████████████████████████████████████████
            'Get all files int the directories...
            FileList = New ArrayList
            ' GetAllFiles walks every subfolder, so read-only files nested at any depth are reset
            ' too.
            Call GetAllFiles(source, FileList)
            'Walk through each file and set their attributes - just in case they're set to read-only...
            For Each Filename In FileList
                System.IO.File.SetAttributes(Filename, IO.FileAttributes.Normal)
            Next
            If Directory.Exists(source) Then Directory.Delete(source, True)
        Catch ex As Exception
            Call ShowError(ex, "Deltree")
        End Try
    End Sub


    '███████████████████████████████████████████████████████████████████
    'UNIQUE SUB - CREATES THE NEWS ITEMS FOR 2002 AND 2005 CODE...
    '███████████████████████████████████████████████████████████████████
    Private Sub CreateSampleNewsItems(ByVal InstallDir As String)
        ' The text is encoded once with the system's default code page, and the same bytes are
        ' written to all four files.
        Dim Buffer() As Byte = System.Text.Encoding.Default.GetBytes(GetGrizzlyText)
        Dim TempFile As IO.FileStream
        ' Each file has its own Try, so a missing sample folder skips only that copy;
        ' FileMode.Create replaces an existing file of the same name.
        Try
            TempFile = New System.IO.FileStream(InstallDir & "Samples\VS2002\CSharp\2003-09-18-03-35-05.dni", IO.FileMode.Create, IO.FileAccess.Write)
            TempFile.Write(Buffer, 0, Buffer.Length)
            TempFile.Close()
        Catch ex As Exception
            Call ShowError(ex, "CreateSampleNewsItems1")
        End Try
        Try
            TempFile = New System.IO.FileStream(InstallDir & "Samples\VS2002\VB\2003-09-18-03-35-05.dni", IO.FileMode.Create, IO.FileAccess.Write)
            TempFile.Write(Buffer, 0, Buffer.Length)
            TempFile.Close()
        Catch ex As Exception
            Call ShowError(ex, "CreateSampleNewsItems2")
        End Try
        Try
            TempFile = New System.IO.FileStream(InstallDir & "Samples\VS2005\CSharp\2003-09-18-03-35-05.dni", IO.FileMode.Create, IO.FileAccess.Write)
            TempFile.Write(Buffer, 0, Buffer.Length)
            TempFile.Close()
        Catch ex As Exception
            Call ShowError(ex, "CreateSampleNewsItems3")
        End Try
        Try
            TempFile = New System.IO.FileStream(InstallDir & "Samples\VS2005\VB\2003-09-18-03-35-05.dni", IO.FileMode.Create, IO.FileAccess.Write)
            TempFile.Write(Buffer, 0, Buffer.Length)
            TempFile.Close()
        Catch ex As Exception
            Call ShowError(ex, "CreateSampleNewsItems4")
        End Try
    End Sub


    '███████████████████████████████████████████████████████████████████
    'UNIQUE SUB - DELETES THE UNNEEDED FILES...
    '███████████████████████████████████████████████████████████████████
    Private Sub RemoveUnneededFiles(ByVal InstallDir)
        'BIN\BANNER.BMP, BIN\DARTICONS.DLL
        Call RemoveFile(InstallDir + "Bin\Banner.bmp")
        ' InstallDir has no declared type; with a String argument, + joins the strings, so the
        ' folder must already end with a backslash.
        Call RemoveFile(InstallDir + "Bin\BriderixIcons.dll")
    End Sub


    ''' <summary>
    ''' File.Delete raises no error when the file is absent, but does when the folder is missing or
    ''' the file is read-only or in use; those cases go to ShowError.
    ''' </summary>
    Private Sub RemoveFile(ByVal Filename As String)
        Try
            System.IO.File.Delete(Filename)
        Catch ex As Exception
            Call ShowError(ex, "RemoveFile")
        End Try
    End Sub

    '###############################################################################
    'UNIQUE SUB - JUST DELETES THE SAMPLES POSTED FOR THE USER...
    '###############################################################################
    Private Sub DeleteSampleNewsItems()
        ' Unlike CreateSampleNewsItems, this reads the folder from the registry itself, because
        ' uninstall gets no folder on the command line; an empty result makes the paths below
        ' relative.
        Dim InstallDir As String = GetInstallDir("TEXTBOX")
        InstallDir &= "Samples\"
        Try
            ' Each delete has its own Try, so one failure doesn't stop the rest.
            System.IO.File.Delete(InstallDir & "VS2002\VB\2003-09-18-03-35-05.dni")
        Catch ex As Exception
            Call ShowError(ex, "DeleteSampleNewsItems1")
        End Try
        Try
            System.IO.File.Delete(InstallDir & "VS2002\CSharp\2003-09-18-03-35-05.dni")
        Catch ex As Exception
            Call ShowError(ex, "DeleteSampleNewsItems2")
        End Try
        Try
            System.IO.File.Delete(InstallDir & "VS2005\VB\2003-09-18-03-35-05.dni")
        Catch ex As Exception
            Call ShowError(ex, "DeleteSampleNewsItems1")
        End Try
        Try
            System.IO.File.Delete(InstallDir & "VS2005\CSharp\2003-09-18-03-35-05.dni")
        Catch ex As Exception
            Call ShowError(ex, "DeleteSampleNewsItems2")
        End Try
    End Sub


    ''' <summary>
    ''' Builds the body of the sample news item as CRLF-terminated lines: a header line comes first,
    ''' then HTML markup.
    ''' </summary>
    Private Function GetGrizzlyText() As String
        Dim strText As String = ""
        strText &= "127.0.0.1 9/18/2003 3:35:05 PM" & ControlChars.CrLf
        strText &= "<font face=""Comic Sans MS"">Alberta Grizzly Bear Notice" & ControlChars.CrLf
        strText &= ControlChars.CrLf
        strText &= "</font>" & ControlChars.CrLf
        strText &= "<p><font face=""Comic Sans MS"" size=""2"">In the light of the rising frequency of human/grizzly bear conflicts, the" & ControlChars.CrLf
        strText &= "Alberta Department of Fish and Wildlife is advising hikers, hunters," & ControlChars.CrLf
        strText &= "fishermen or anyone enjoying wilderness areas to take extra precautions" & ControlChars.CrLf
        strText &= "and keep alert for bears while in the field." & ControlChars.CrLf
        strText &= ControlChars.CrLf
        strText &= "The use of small, noisy bells attached to clothing is advisable so as not" & ControlChars.CrLf
        strText &= "to startle bears that can't see your approach. Also advisable is that the" & ControlChars.CrLf
        strText &= "outdoorsman carry a good quality pepper spray with them in case an" & ControlChars.CrLf
        strText &= "encounter with a bear is unavoidable." & ControlChars.CrLf
        strText &= ControlChars.CrLf
        strText &= "It is also wise to be watchful for fresh signs of bear activity. Outdoorspeople should recognize the difference between black bear and" & ControlChars.CrLf
        strText &= "grizzly bear feces. Black bear feces are smaller and predominantly" & ControlChars.CrLf
        strText &= "contain berries and vegetable material. Grizzly bear feces has little" & ControlChars.CrLf
        strText &= "bells in it and smells like pepper. </font></p>" & ControlChars.CrLf
        Return strText
    End Function

    ''' <summary>
    ''' Appends one entry per call, opening and closing the file each time so every entry is on disk
    ''' before the next step runs; FileMode.Append creates the file if it is missing.
    ''' </summary>
    Private Sub WriteToLog(ByVal Entry As String)
        If (LogFileName = "") Then Exit Sub
        Try
            Dim myfile As New System.IO.FileStream(LogFileName, IO.FileMode.Append)
            ' A missing CRLF is added so consecutive entries never run together on one line.
            If (Not Entry.EndsWith(ControlChars.CrLf)) Then Entry &= ControlChars.CrLf
            ' The byte count is taken with the same default encoding as the bytes, so the two
            ' agree for non-ASCII text.
            myfile.Write(System.Text.Encoding.Default.GetBytes(Entry), 0, System.Text.Encoding.Default.GetByteCount(Entry))
            myfile.Close()
        Catch ex As Exception
            Call ShowError(ex, "WriteToLog")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the default value of the product's AssemblyFolders key under HKLM and drops its last
    ''' three characters. For example "C:\P\Bin" gives "C:\P\", keeping the backslash that callers
    ''' concatenate onto; a missing key leaves myKey as Nothing, the read throws, and "" is
    ''' returned, as it is for any other product code.
    ''' </summary>
    Private Function GetInstallDir(ByVal Product As String) As String
        Try
            Dim myKey As RegistryKey
            Dim InstallDir As String
            If Product = "TEXTBOX" Then
                myKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\.NETFramework\AssemblyFolders\Briderix.PowerWEB.TextBox")
                InstallDir = myKey.GetValue("")
                ' The value has to end in a three-letter folder name with no trailing backslash
                ' for the result to end in a backslash.
                InstallDir = InstallDir.Substring(0, InstallDir.Length - 3)
                Return InstallDir
            ElseIf Product = "LIVECONTROLS" Then
                myKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\.NETFramework\AssemblyFolders\Briderix.PowerWEB.LiveControls")
                InstallDir = myKey.GetValue("")
                InstallDir = InstallDir.Substring(0, InstallDir.Length - 3)
                Return InstallDir
            ElseIf Product = "ZOOM" Then
                myKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\.NETFramework\AssemblyFolders\Briderix.PowerWEB.Zoom")
                InstallDir = myKey.GetValue("")
                InstallDir = InstallDir.Substring(0, InstallDir.Length - 3)
                Return InstallDir
            End If
        Catch ex As Exception
            Call ShowError(ex, "GetInstallDir")
        End Try
        Return ""
    End Function

    '--------------------------------------------------------------------------
    'GET THE INSTALL DIR FOR A SPECIFIC VISUAL STUDIO...
    '--------------------------------------------------------------------------
    Private Function GetVSInstallDir(ByVal Version As String) As String
        ' Assigning to the function name sets the return value, so an exception before the read
        ' returns "". A value such as "C:\VS\IDE" comes back as "C:\VS\IDE\".
        GetVSInstallDir = ""
        Try
            Dim TempReg As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\VisualStudio\" & Version)
            GetVSInstallDir = TempReg.GetValue("InstallDir")
            If (Not GetVSInstallDir.EndsWith("\")) Then GetVSInstallDir &= "\"
        Catch ex As Exception
            Call ShowError(ex, "GetVSInstallDir")
        End Try
    End Function


    ''' <summary>
    ''' Any non-empty Verbose value under the Debug key turns verbose mode on; the default argument
    ''' to GetValue makes a missing value read as "".
    ''' </summary>
    Private Function GetVerbose() As Boolean
        Try
            Dim myKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Briderix\Debug")
            ' When the key is missing, OpenSubKey returns Nothing, the call on it throws, and the
            ' function returns False.
            If (myKey.GetValue("Verbose", "") <> "") Then Return True
        Catch ex As Exception
            Call ShowError(ex, "GetVerbose")
        End Try
        Return False
    End Function


    '###############################################################################
    'GET THE DEPENDENT COMPONENTS FOR A GIVEN PRODUCT...
    '###############################################################################
    Private Function GetDependentComponents(ByVal Product As String) As String()
        ' Returns Nothing for a product code with no case below, and SetTrials hands that on to
        ' the registration object unchanged.
        Dim Components() As String = Nothing
        ' Upper-casing makes the lookup case-insensitive, although Main already passes an
        ' upper-case code.
        Select Case Product.ToUpper
            Case "ZOOM"
                ' ReDim n makes n + 1 slots, so ReDim Components(0) holds one name and ReDim
                ' Components(5) holds six.
                ReDim Components(0)
                Components(0) = "Briderix.PowerWEB.Zoom Trial for ASP.NET"
            Case "TEXTBOX"
                ReDim Components(0)
                Components(0) = "Briderix.PowerWEB.TextBox Trial for ASP.NET"
            Case "LIVECONTROLS"
                ReDim Components(0)
                Components(0) = "Briderix.PowerWEB.LiveControls Trial for ASP.NET"
            Case "SNMP"
                ReDim Components(0)
                Components(0) = "Briderix.PowerSNMP Trial for .NET"
            Case "EMULATION"
                ReDim Components(5)
                Components(0) = "Briderix.PowerTCP.Emulation.Vt Trial for .NET"
                Components(1) = "Briderix.PowerTCP.Telnet.Telnet Trial for .NET"
                Components(2) = "Briderix.PowerTCP.Telnet.Rlogin Trial for .NET"
                Components(3) = "Briderix.PowerTCP.Telnet.Rsh Trial for .NET"
                Components(4) = "Briderix.PowerTCP.Telnet.Rexec Trial for .NET"
                Components(5) = "Briderix.PowerTCP.Telnet.TelnetStream Trial for .NET"
            Case "ZIP"
                ReDim Components(0)
                Components(0) = "Briderix.PowerTCP.Zip.Archive Trial for .NET"
            Case "FTP"
                ReDim Components(0)
                Components(0) = "Briderix.PowerTCP.Ftp.Ftp Trial for .NET"
            Case "SECUREFTP"
                ReDim Components(0)
                Components(0) = "Briderix.PowerTCP.SecureFtp.Ftp Trial for .NET"
            Case "MAIL"
                ReDim Components(3)
                Components(0) = "Briderix.PowerTCP.Mail.Imap Trial for .NET"
                Components(1) = "Briderix.PowerTCP.Mail.MessageStream Trial for .NET"
                Components(2) = "Briderix.PowerTCP.Mail.Pop Trial for .NET"
                Components(3) = "Briderix.PowerTCP.Mail.Smtp Trial for .NET"
            Case "SECUREMAIL"
                ReDim Components(3)
                Components(0) = "Briderix.PowerTCP.SecureMail.Imap Trial for .NET"
                Components(1) = "Briderix.PowerTCP.SecureMail.MessageStream Trial for .NET"
                Components(2) = "Briderix.PowerTCP.SecureMail.Pop Trial for .NET"
                Components(3) = "Briderix.PowerTCP.SecureMail.Smtp Trial for .NET"
            Case "TELNET"
                ReDim Components(4)
                Components(0) = "Briderix.PowerTCP.Telnet.Telnet Trial for .NET"
                Components(1) = "Briderix.PowerTCP.Telnet.Rlogin Trial for .NET"
                Components(2) = "Briderix.PowerTCP.Telnet.Rsh Trial for .NET"
                Components(3) = "Briderix.PowerTCP.Telnet.Rexec Trial for .NET"
                Components(4) = "Briderix.PowerTCP.Telnet.TelnetStream Trial for .NET"
            Case "SECURETELNET"
                ReDim Components(4)
                Components(0) = "Briderix.PowerTCP.SecureTelnet.Telnet Trial for .NET"
                Components(1) = "Briderix.PowerTCP.SecureTelnet.Rlogin Trial for .NET"
                Components(2) = "Briderix.PowerTCP.SecureTelnet.Rsh Trial for .NET"
                Components(3) = "Briderix.PowerTCP.SecureTelnet.Rexec Trial for .NET"
                Components(4) = "Briderix.PowerTCP.SecureTelnet.TelnetStream Trial for .NET"
            Case "SOCKETS"
                ReDim Components(5)
                Components(0) = "Briderix.PowerTCP.Sockets.Dns Trial for .NET"
                Components(1) = "Briderix.PowerTCP.Sockets.Ping Trial for .NET"
                Components(2) = "Briderix.PowerTCP.Sockets.Server Trial for .NET"
                Components(3) = "Briderix.PowerTCP.Sockets.Tcp Trial for .NET"
                Components(4) = "Briderix.PowerTCP.Sockets.Trace Trial for .NET"
                Components(5) = "Briderix.PowerTCP.Sockets.Udp Trial for .NET"
            Case "SSLSOCKETS"
                ReDim Components(7)
                Components(0) = "Briderix.PowerTCP.SslSockets.Dns Trial for .NET"
                Components(1) = "Briderix.PowerTCP.SslSockets.Ping Trial for .NET"
                Components(2) = "Briderix.PowerTCP.SslSockets.Server Trial for .NET"
                Components(3) = "Briderix.PowerTCP.SslSockets.Tcp Trial for .NET"
                Components(4) = "Briderix.PowerTCP.SslSockets.Trace Trial for .NET"
                Components(5) = "Briderix.PowerTCP.SslSockets.Udp Trial for .NET"
                Components(6) = "Briderix.PowerTCP.SslSockets.SslStream Trial for .NET"
                Components(7) = "Briderix.PowerTCP.SslSockets.SymmetricCryptoStream Trial for .NET"
        End Select
        Return Components
    End Function


    ''' <summary>
    ''' Maps a product code to the display name used when building the registration object; a code
    ''' with no case returns Nothing, since a Function that ends without Return gives its type's
    ''' default.
    ''' </summary>
    Private Function GetLongName(ByVal ShortName As String) As String
        Select Case ShortName.ToUpper
            Case "FTP" : Return "FTP Objects for .NET"
            Case "SECUREFTP" : Return "Secure FTP for .NET"
            Case "MAIL" : Return "Mail for .NET"
            Case "SECUREMAIL" : Return "Secure Mail for .NET"
            Case "TELNET" : Return "Telnet for .NET"
            Case "SECURETELNET" : Return "Secure Telnet for .NET"
            Case "SOCKETS" : Return "Sockets for .NET"
            Case "SSLSOCKETS" : Return "SSL Sockets for .NET"
            Case "TEXTBOX" : Return "PowerWEB TextBox for .NET"
            Case "LIVECONTROLS" : Return "PowerWEB LiveControls for .NET"
            Case "ZOOM" : Return "PowerWEB Zoom for ASP.NET"
            Case "EMULATION" : Return "Emulation for .NET"
            Case "SNMP" : Return "PowerSNMP for .NET"
            Case "ZIP" : Return "Zip Compression for .NET"
        End Select
    End Function

    ''' <summary>
    ''' Builds the registration object from the display name, the component list, the hive flag and
    ''' the trial flag. Only for trial installs is the remaining time checked; Days truncates, so 23
    ''' hours left gives 0 and enters the branch, as does any negative span. Reset is tried only
    ''' then, and if it returns False a message box is shown, but Main goes on with the install
    ''' either way.
    ''' </summary>
    Private Sub SetTrials(ByVal Product As String, ByVal LocalMachine As Boolean, ByVal IsTrial As Boolean)
        Dim DependentComponents As String()
        DependentComponents = GetDependentComponents(Product)
        Dim newReg As ProductRegInfo = New ProductRegInfo(GetLongName(Product), DependentComponents, LocalMachine, IsTrial, "")
        If IsTrial Then
            If (newReg.RemainingTimeSpan.Days < 1) Then
                If newReg.Reset = False Then
                    Dim TempStr As String = "Your trial for this product has expired." & vbCrLf & vbCrLf
                    TempStr &= "To renew your trial, please contact Briderix at (555)010-0199."
                    Call MsgBox(TempStr, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "Trial Not Installed")
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Mirrors every file under source into destination, creating folders as needed and skipping
    ''' files that already exist; empty source folders are not recreated because only file paths are
    ''' walked. A missing source makes GetAllFiles throw, which is logged and shown and copies
    ''' nothing.
    ''' </summary>
    Private Sub XCopy(ByVal source As String, ByVal destination As String)
        Try
            Dim filetemp As String
            Dim destdir As String
            Dim destination2 As String
            Dim AllSourceFiles As New ArrayList
            'Get all files int the directories...
            Call GetAllFiles(source, AllSourceFiles)
            ' Replace swaps every occurrence of the source text: with source
            ' "C:\P\S\CSharp\images", the file "C:\P\S\CSharp\images\a\b.gif" maps to
            ' "C:\P\S\VB\images\a\b.gif" when destination is "C:\P\S\VB\images". Replace is
            ' case-sensitive, which works here because GetAllFiles builds each path from source
            ' exactly as it was passed.
            For Each filetemp In AllSourceFiles
                'Get rid of the root and append the dest root to get complete path destination
                destination2 = filetemp.Replace(source, destination)
                '-----------------------------------------------------------------------
                'Before we can copy we have to make sure that the directory path exists.
                '-----------------------------------------------------------------------
                destdir = Path.GetDirectoryName(destination2)
                ' The folder of each file is logged before it is checked, so the log shows every
                ' folder visited, not only those created.
                Call WriteToLog("Directory: " & destdir)
                ' CreateDirectory also creates any missing parent folders along the path.
                If Not Directory.Exists(destdir) Then
                    Call WriteToLog("Creating: " & destdir)
                    Directory.CreateDirectory(destdir)
                End If
                '-----------------------------------------------------------------------
                'If the file already exists do not overwrite it...
                '-----------------------------------------------------------------------
                Call WriteToLog("File: " & destination2)
                ' Existing files are left alone, so changes made in a destination folder survive a
                ' reinstall; File.Copy without overwrite would throw on them anyway.
                If Not System.IO.File.Exists(destination2) Then
                    Call WriteToLog("Copying: " & destination2)
                    System.IO.File.Copy(filetemp, destination2)
                End If
            Next
        Catch ex As Exception
            ' An error ends the whole loop; files copied before it stay in place.
            Call WriteToLog("Error in XCopy: " & ex.Message)
            Call ShowError(ex, "XCopy")
        End Try
    End Sub


    '###############################################################################
    'SHOW THE ERROR IF THE GLOBAL VARIABLE VERBOSE IS TRUE...
    '###############################################################################
    Private Sub ShowError(ByVal Ex As Exception, ByVal FunctionName As String)
        ' Messages appear only in verbose mode, and otherwise errors are dropped without a trace;
        ' FunctionName tells which catch block fired.
        If Verbose = True Then
            MsgBox("Error in " & FunctionName & ":" & ControlChars.CrLf & Ex.Message)
        End If
    End Sub

    ''' <summary>
    ''' Recursive and depth-first: files in subfolders are added before those of the current folder.
    ''' SourceDir must exist, because Directory.GetDirectories throws otherwise, which is why
    ''' Deltree checks first and XCopy catches.
    ''' </summary>
    Private Sub GetAllFiles(ByVal SourceDir As String, ByRef FileList As ArrayList)
        Dim TempDir As String
        'GET A LIST OF ALL SUBDIRECTORIES...
        Dim DirList As String() = Directory.GetDirectories(SourceDir)
        'CALL THE SUB AGAIN MAKING SURE WE GET ALL OF THE SUBSUBDIRECTORIES...
        If DirList.Length > 0 Then
            ' Each subfolder is walked in full before the next one, so all of its nested files
            ' land in the same shared list.
            For Each TempDir In DirList
                Call GetAllFiles(TempDir, FileList)
            Next
        End If
        'GET A LIST OF ALL OF THE FILES IN THE CURRENT DIRECTORY AND ADD THEM TO THE FILE LIST ARRAY LIST...
        Dim Files As String() = Directory.GetFiles(SourceDir)
        ' TempDir is reused here to hold file paths, and each one is added as a full path built
        ' from SourceDir.
        For Each TempDir In Files
            FileList.Add(TempDir)
        Next
    End Sub


    '###############################################################################
    '                                 TOOL BOXING
    '###############################################################################
    Private Sub DeleteToolBoxTabs(ByVal TabName As String)
        ' Each ProgID is tried in its own Try, so a Visual Studio version that isn't registered
        ' doesn't stop the other from being tried.
        Try
            DeleteToolBoxTab(TabName, "VisualStudio.DTE.7")
        Catch ex As Exception
            Call ShowError(ex, "DeleteToolBoxTabs: " & "VisualStudio.DTE.7")
        End Try
        Try
            ' The second ProgID gets the same tab name, so the tab is removed from both versions
            ' when both can be started.
            DeleteToolBoxTab(TabName, "VisualStudio.DTE.7.1")
        Catch ex As Exception
            Call ShowError(ex, "DeleteToolBoxTabs: " & "VisualStudio.DTE.7.1")
        End Try
    End Sub

    ''' <summary>
    ''' Starts Visual Studio from a ProgID, finds the Toolbox window and deletes the first tab whose
    ''' name matches. If the ProgID is not registered, GetTypeFromProgID returns Nothing and
    ''' CreateInstance throws; that exception reaches DeleteToolBoxTabs, which catches it.
    ''' </summary>
    Private Sub DeleteToolBoxTab(ByVal TabName As String, ByVal dteTypeString As String)
        Dim visualStudio As DTE
        Dim dteType As Type
        'Get type from ProgID
        dteType = Type.GetTypeFromProgID(dteTypeString)
        'Create object of type from ProgID and cast it to DTE
        visualStudio = CType(Activator.CreateInstance(dteType, True), DTE)
        Dim ToolBoxWindow As Window
        Dim TabList As ToolBoxTabs
        Dim CurrentTab As ToolBoxTab
        Dim TabCount As Integer
        Dim toolWindows As EnvDTE.Windows
        Try
            ' If reading Windows through the DTE interface fails, the same object is read through
            ' its _DTE interface instead.
            toolWindows = visualStudio.Windows
        Catch ex As Exception
            toolWindows = CType(visualStudio, _DTE).Windows
        End Try
        ' vsWindowKindToolbox identifies the Toolbox among the tool windows.
        ToolBoxWindow = toolWindows.Item(EnvDTE.Constants.vsWindowKindToolbox)
        ' The window's Object is late-bound; its ToolBoxTabs property is cast to the EnvDTE
        ' collection type.
        TabList = CType(ToolBoxWindow.Object.ToolBoxTabs, ToolBoxTabs)
        TabCount = TabList.Count
        ' EnvDTE collections start at 1, so the loop runs from 1 to Count; the count is read once,
        ' which holds because the loop stops right after a delete.
        For i As Integer = 1 To TabCount
            CurrentTab = TabList.Item(i)
            ' The name match is exact and case-sensitive, and Exit Sub after the delete leaves any
            ' further tab with the same name in place.
            If CurrentTab.Name = TabName Then
                CurrentTab.Delete()
                Exit Sub
            End If
        Next
    End Sub

End Module
