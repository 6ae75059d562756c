''' <summary>
''' Runs the program under mono in a fresh sandbox for each test and checks what its INSTALL,
''' UNINSTALL and CLEANUP actions leave behind: files copied or deleted under a demo folder, IIS
''' virtual directories in the sandbox's on-disk metabase, and trial values in Mono's file-based
''' registry. The helpers build the source trees that INSTALL copies from and list the folders it
''' should fill. Before UNINSTALL, the tests record the Bin folder under AssemblyFolders, because
''' that action is given no folder.
''' </summary>
Public Class BriderixTests
    ''' <summary>
    ''' The uninstall tests store the product's Bin folder as this key's default value, which is how
    ''' UNINSTALL learns where the files are.
    ''' </summary>
    Private Const AssemblyFolders As String = "SOFTWARE\Microsoft\.NETFramework\AssemblyFolders\"
    ''' <summary>
    ''' The trial tests expect one value per component under this key, in the machine hive, or in
    ''' the current-user hive when /cu is given.
    ''' </summary>
    Private Const License As String = "Software\Briderix\PowerTCP\License"
    Private Const ZoomTrial As String = "Briderix.PowerWEB.Zoom Trial for ASP.NET"
    Private ReadOnly ZoomSamples() As String = {"ZoomConfigurator", "ZoomPointsOfInterest", "ZoomShop"}

    ''' <summary>The folders that INSTALL ZOOM fills from each sample's VS2002\CSharp folder.</summary>
    Private Function ZoomCopies() As IEnumerable(Of String)
        ' Three samples times three targets gives nine folders, for example
        ' demo\Samples\ZoomShop\VS2005\VB.
        Return From sample In ZoomSamples From target In {"VS2002\VB", "VS2005\VB", "VS2005\CSharp"} Select "demo\Samples\" & sample & "\" & target
    End Function

    ''' <summary>
    ''' Each sample's source tree has a nested images\sub folder, so a copy that is not recursive
    ''' fails. Of the three Bin files, INSTALL ZOOM is expected to delete the first two and keep the
    ''' Zoom assembly.
    ''' </summary>
    Private Sub MakeZoomFiles(ByVal sandbox As MonoSandbox)
        For Each sample As String In ZoomSamples
            sandbox.MakeFile("demo\Samples\" & sample & "\VS2002\CSharp\images\sub\map.gif")
            sandbox.MakeFile("demo\Samples\" & sample & "\VS2002\CSharp\style\site.css")
        Next
        sandbox.MakeFile("demo\Bin\Banner.bmp")
        sandbox.MakeFile("demo\Bin\BriderixIcons.dll")
        sandbox.MakeFile("demo\Bin\Briderix.PowerWEB.Zoom.dll")
    End Sub

    Private Sub MakeTextBoxFiles(ByVal sandbox As MonoSandbox)
        sandbox.MakeFile("demo\Samples\VS2002\CSharp\icons\edit.ico")
        ' The Bin copy holds "new" and the VS2005\CSharp copy holds "old", so reading the latter
        ' back shows whether INSTALL overwrote it.
        sandbox.MakeFile("demo\Bin\Briderix.PowerWEB.TextBox.dll", "new")
        sandbox.MakeFile("demo\Samples\VS2005\CSharp\Bin\Briderix.PowerWEB.TextBox.dll", "old")
    End Sub

    Private Function Lines(ByVal text As String) As String()
        ' Splitting on both CR and LF and dropping empty entries turns CRLF or LF text into whole
        ' Name=Value lines that Assert.Contains can match exactly.
        Return text.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub CleanupDeletesBinTemp()
        Using sandbox As New MonoSandbox()
            ' The nested work folder checks that CLEANUP removes bin\temp with everything in it,
            ' while keep.dll beside it must survive.
            sandbox.MakeFile("demo\bin\temp\work\file.tmp")
            sandbox.MakeFile("demo\bin\keep.dll")
            sandbox.Run("Briderix.exe", "/a", "CLEANUP", "ZOOM", sandbox.Windows("demo"))
            Assert.False(sandbox.Exists("demo\bin\temp"))
            Assert.True(sandbox.Exists("demo\bin\keep.dll"))
        End Using
    End Sub

    <Fact>
    Public Sub InstallZoomFillsTheMissingSampleFoldersWithoutOverwriting()
        Using sandbox As New MonoSandbox()
            MakeZoomFiles(sandbox)
            ' This existing file, whose content is "mine", must come through INSTALL unchanged.
            sandbox.MakeFile("demo\Samples\ZoomShop\VS2005\VB\style\site.css", "mine")
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "ZOOM", sandbox.Windows("demo"))
            For Each folder As String In ZoomCopies()
                Assert.True(sandbox.Exists(folder & "\images\sub\map.gif"))
                Assert.True(sandbox.Exists(folder & "\style\site.css"))
            Next
            Assert.Equal("mine", File.ReadAllText(sandbox.Local("demo\Samples\ZoomShop\VS2005\VB\style\site.css")))
            Assert.False(sandbox.Exists("demo\Bin\Banner.bmp"))
            Assert.False(sandbox.Exists("demo\Bin\BriderixIcons.dll"))
            Assert.True(sandbox.Exists("demo\Bin\Briderix.PowerWEB.Zoom.dll"))
        End Using
    End Sub

    <Fact>
    Public Sub InstallLiveControlsCopiesItsAssemblyIntoTheVS2005BinFolders()
        Using sandbox As New MonoSandbox()
            sandbox.MakeFile("demo\Samples\VS2002\CSharp\slides\one.jpg")
            sandbox.MakeFile("demo\Bin\Briderix.PowerWEB.LiveControls.dll")
            sandbox.MakeFile("demo\Bin\imagelabelcontrol.dll")
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "LIVECONTROLS", sandbox.Windows("demo"))
            Assert.True(sandbox.Exists("demo\Samples\VS2005\VB\slides\one.jpg"))
            For Each sample As String In {"CSharp", "VB", "LiveTutorial"}
                Assert.True(sandbox.Exists("demo\Samples\VS2005\" & sample & "\Bin\Briderix.PowerWEB.LiveControls.dll"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub InstallTextBoxWritesNewsItemsOverwritesBinCopiesAndSharesCommon()
        Using sandbox As New MonoSandbox()
            MakeTextBoxFiles(sandbox)
            ' With only /vb 1 given, the VB virtual directory is made and the CSharp one is not.
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "TEXTBOX", sandbox.Windows("demo"), "/vb", "1")
            For Each sample As String In {"VS2002\CSharp", "VS2002\VB", "VS2005\CSharp", "VS2005\VB"}
                Assert.Contains("Alberta Grizzly Bear Notice", File.ReadAllText(sandbox.Local("demo\Samples\" & sample & "\2003-09-18-03-35-05.dni")))
            Next
            Assert.Equal("new", File.ReadAllText(sandbox.Local("demo\Samples\VS2005\CSharp\Bin\Briderix.PowerWEB.TextBox.dll")))
            Assert.Equal("new", File.ReadAllText(sandbox.Local("demo\Samples\VS2005\VB\Bin\Briderix.PowerWEB.TextBox.dll")))
            ' The Common virtual directory points at demo\Common and has no AppRoot line; the
            ' metabase writes AppRoot only when AppCreate is invoked, so it was never made an
            ' application.
            Dim common() As String = Lines(sandbox.VirtualDirectory("PowerWEB_TextBox_Common"))
            Assert.Contains("Path=" & sandbox.Windows("demo\Common"), common)
            Assert.DoesNotContain(common, Function(line) line.StartsWith("AppRoot="))
            Assert.NotNull(sandbox.VirtualDirectory("PowerWEB_TextBox_VB"))
            Assert.Null(sandbox.VirtualDirectory("PowerWEB_TextBox_CSharp"))
        End Using
    End Sub

    <Fact>
    Public Sub UninstallFindsTheFolderInTheRegistryAndDeletesReadOnlyCopies()
        Using sandbox As New MonoSandbox()
            MakeZoomFiles(sandbox)
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "ZOOM", sandbox.Windows("demo"))
            ' One copied file is made read-only, so UNINSTALL has to delete it despite that
            ' attribute.
            File.SetAttributes(sandbox.Local("demo\Samples\ZoomShop\VS2005\VB\images\sub\map.gif"), FileAttributes.ReadOnly)
            ' An empty name sets the key's default value; UNINSTALL below gets no folder argument
            ' and must find demo\Bin here.
            sandbox.SetRegistryValue(True, AssemblyFolders & "Briderix.PowerWEB.Zoom", "", sandbox.Windows("demo\Bin"))
            sandbox.Run("Briderix.exe", "/a", "UNINSTALL", "ZOOM")
            For Each folder As String In ZoomCopies()
                Assert.False(sandbox.Exists(folder & "\images"))
                Assert.False(sandbox.Exists(folder & "\style"))
            Next
            ' Only the copies go; the VS2002\CSharp sources they came from must remain.
            For Each sample As String In ZoomSamples
                Assert.True(sandbox.Exists("demo\Samples\" & sample & "\VS2002\CSharp\images\sub\map.gif"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub UninstallTextBoxDeletesTheNewsItems()
        Using sandbox As New MonoSandbox()
            MakeTextBoxFiles(sandbox)
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "TEXTBOX", sandbox.Windows("demo"))
            sandbox.SetRegistryValue(True, AssemblyFolders & "Briderix.PowerWEB.TextBox", "", sandbox.Windows("demo\Bin"))
            sandbox.Run("Briderix.exe", "/a", "UNINSTALL", "TEXTBOX")
            For Each sample As String In {"VS2002\CSharp", "VS2002\VB", "VS2005\CSharp", "VS2005\VB"}
                Assert.False(sandbox.Exists("demo\Samples\" & sample & "\2003-09-18-03-35-05.dni"))
            Next
            Assert.False(sandbox.Exists("demo\Samples\VS2005\CSharp\Bin"))
        End Using
    End Sub

    <Fact>
    Public Sub InstallMakesTheChosenLanguagesVirtualDirectoriesAsApplications()
        Using sandbox As New MonoSandbox()
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "ZOOM", sandbox.Windows("demo"), "/cs", "1")
            ' Each pair holds the short name used in the virtual directory's name and the sample
            ' folder it must point at. For example, Shop gives PowerWEB_Zoom_Shop_CSharp at
            ' demo\Samples\ZoomShop\VS2002\CSharp.
            For Each entry As String() In {({"Config", "ZoomConfigurator"}), ({"POI", "ZoomPointsOfInterest"}), ({"Shop", "ZoomShop"})}
                Dim properties() As String = Lines(sandbox.VirtualDirectory("PowerWEB_Zoom_" & entry(0) & "_CSharp"))
                Assert.Contains("Path=" & sandbox.Windows("demo\Samples\" & entry(1) & "\VS2002\CSharp"), properties)
                Assert.Contains("DefaultDoc=WebForm1.aspx", properties)
                ' The AppRoot line shows the entry was made an application through AppCreate. Only
                ' /cs was given, so no VB entry may exist.
                Assert.Contains(properties, Function(line) line.StartsWith("AppRoot="))
                Assert.Null(sandbox.VirtualDirectory("PowerWEB_Zoom_" & entry(0) & "_VB"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub InstallingAgainUpdatesTheVirtualDirectories()
        Using sandbox As New MonoSandbox()
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "ZOOM", sandbox.Windows("demo"), "/cs", "1")
            ' The metabase's Add throws for a name that already exists, so this second run passes
            ' only if the existing entries are updated and their Path follows the new folder.
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "ZOOM", sandbox.Windows("moved"), "/cs", "1")
            Assert.Contains("Path=" & sandbox.Windows("moved\Samples\ZoomShop\VS2002\CSharp"), Lines(sandbox.VirtualDirectory("PowerWEB_Zoom_Shop_CSharp")))
        End Using
    End Sub

    <Fact>
    Public Sub UninstallRemovesOnlyTheProductsVirtualDirectories()
        Using sandbox As New MonoSandbox()
            ' All three products get both language variants, so each uninstall below must remove
            ' its own entries and leave the others, including FTPClient beside SecureFTPClient.
            For Each product As String In {"ZOOM", "SECUREFTP", "FTP"}
                sandbox.Run("Briderix.exe", "/a", "INSTALL", product, sandbox.Windows("demo"), "/cs", "1", "/vb", "1")
            Next
            sandbox.Run("Briderix.exe", "/a", "UNINSTALL", "ZOOM")
            Assert.Null(sandbox.VirtualDirectory("PowerWEB_Zoom_Config_CSharp"))
            Assert.Null(sandbox.VirtualDirectory("PowerWEB_Zoom_Shop_VB"))
            Assert.NotNull(sandbox.VirtualDirectory("PowerTCP_SecureFTPClient_VB"))
            sandbox.Run("Briderix.exe", "/a", "UNINSTALL", "SECUREFTP")
            Assert.Null(sandbox.VirtualDirectory("PowerTCP_SecureFTPClient_CSharp"))
            Assert.Null(sandbox.VirtualDirectory("PowerTCP_SecureFTPClient_VB"))
            Assert.NotNull(sandbox.VirtualDirectory("PowerTCP_FTPClient_VB"))
        End Using
    End Sub

    <Fact>
    Public Sub TrialStartsOnceForEachComponentAndAPlainInstallClearsIt()
        Using sandbox As New MonoSandbox()
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "ZOOM", sandbox.Windows("demo"), "/TRIAL")
            ' The first /TRIAL run writes a value starting with T- into the machine hive.
            Dim started As String = sandbox.GetRegistryValue(True, License, ZoomTrial)
            Assert.StartsWith("T-", started)
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "ZOOM", sandbox.Windows("demo"), "/TRIAL")
            ' A second /TRIAL run must leave that value as it was, and a run without /TRIAL then
            ' removes it.
            Assert.Equal(started, sandbox.GetRegistryValue(True, License, ZoomTrial))
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "ZOOM", sandbox.Windows("demo"))
            Assert.Null(sandbox.GetRegistryValue(True, License, ZoomTrial))

            ' With /cu, the values go to the current-user hive, one for each of the two component
            ' names, and nothing goes to the machine hive.
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "EMULATION", sandbox.Windows("demo"), "/TRIAL", "/cu")
            Assert.StartsWith("T-", sandbox.GetRegistryValue(False, License, "Briderix.PowerTCP.Emulation.Vt Trial for .NET"))
            Assert.StartsWith("T-", sandbox.GetRegistryValue(False, License, "Briderix.PowerTCP.Telnet.TelnetStream Trial for .NET"))
            Assert.Null(sandbox.GetRegistryValue(True, License, "Briderix.PowerTCP.Emulation.Vt Trial for .NET"))
        End Using
    End Sub

    <Fact>
    Public Sub AnExpiredTrialIsResetTwice()
        Using sandbox As New MonoSandbox()
            ' The stored value is T- followed by the tick count of a moment forty days back,
            ' written as a decimal string.
            Dim expired As String = Date.Now.AddDays(-40).Ticks.ToString()
            sandbox.SetRegistryValue(True, License, ZoomTrial, "T-" & expired)
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "ZOOM", sandbox.Windows("demo"), "/TRIAL")
            ' After the run, the value starts with T: and is not simply the old ticks with the new
            ' prefix.
            Assert.StartsWith("T:", sandbox.GetRegistryValue(True, License, ZoomTrial))
            Assert.NotEqual("T:" & expired, sandbox.GetRegistryValue(True, License, ZoomTrial))
            ' The value is set back to T: with the old ticks, and the next /TRIAL run must turn it
            ' into one starting with T*.
            sandbox.SetRegistryValue(True, License, ZoomTrial, "T:" & expired)
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "ZOOM", sandbox.Windows("demo"), "/TRIAL")
            Assert.StartsWith("T*", sandbox.GetRegistryValue(True, License, ZoomTrial))
            ' A third expiry is not reset: the "trial has expired" box shows, and this test stops here.
        End Using
    End Sub

    <Fact>
    Public Sub AnIncompleteActionDoesNothing()
        Using sandbox As New MonoSandbox()
            ' ZOOM comes with no folder after it, and with the action incomplete no trial value
            ' may be written.
            sandbox.Run("Briderix.exe", "/a", "INSTALL", "ZOOM", "/TRIAL")
            Assert.Null(sandbox.GetRegistryValue(True, License, ZoomTrial))
        End Using
    End Sub
End Class
