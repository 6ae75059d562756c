' Test helper for the VB parts: runs a built program under mono as a user would, in a sandbox of
' its own (registry, home folder, IIS metabase and files), with MONO_IOMAP=all and no display.
Public NotInheritable Class MonoSandbox
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "sandbox-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "home"))
    End Sub

    ''' <summary>The sandbox's path for a relative path written with backslashes.</summary>
    Public Function Local(ByVal relativePath As String) As String
        Return Path.Combine(Root, relativePath.Replace("\"c, "/"c))
    End Function

    ''' <summary>The same path written with backslashes, as the programs take it.</summary>
    Public Function Windows(ByVal relativePath As String) As String
        Return Local(relativePath).Replace("/"c, "\"c)
    End Function

    Public Sub MakeFile(ByVal relativePath As String, Optional ByVal content As String = "sample")
        Directory.CreateDirectory(Path.GetDirectoryName(Local(relativePath)))
        File.WriteAllText(Local(relativePath), content)
    End Sub

    Public Function Exists(ByVal relativePath As String) As Boolean
        Return File.Exists(Local(relativePath)) OrElse Directory.Exists(Local(relativePath))
    End Function

    Private Function ValuesFile(ByVal localMachine As Boolean, ByVal keyPath As String) As String
        Dim hive As String = If(localMachine, "registry\LocalMachine\", "home\.mono\registry\CurrentUser\")
        Return Local(hive & keyPath.ToLowerInvariant() & "\values.xml")
    End Function

    ''' <summary>Sets a key's only string value the way Mono's registry keeps it.</summary>
    Public Sub SetRegistryValue(ByVal localMachine As Boolean, ByVal keyPath As String, ByVal name As String, ByVal value As String)
        Dim file As String = ValuesFile(localMachine, keyPath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim values As New XElement("values", New XElement("value", New XAttribute("name", name), New XAttribute("type", "string"), value))
        values.Save(file)
    End Sub

    ''' <summary>A string value from Mono's registry, or Nothing.</summary>
    Public Function GetRegistryValue(ByVal localMachine As Boolean, ByVal keyPath As String, ByVal name As String) As String
        Dim file As String = ValuesFile(localMachine, keyPath)
        If Not IO.File.Exists(file) Then Return Nothing
        Return XElement.Load(file).Elements("value").Where(Function(v) v.Attribute("name").Value = name).Select(Function(v) v.Value).FirstOrDefault()
    End Function

    ''' <summary>The properties file of an IIS virtual directory in the sandbox's metabase, or Nothing.</summary>
    Public Function VirtualDirectory(ByVal name As String) As String
        Dim file As String = Local("metabase\W3svc\1\root\" & name & "\properties.txt")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
    End Function

    ''' <summary>Runs mono on the program beside the test assembly and returns what it printed.</summary>
    Public Function Run(ByVal program As String, ByVal ParamArray args() As String) As String
        Dim words As New List(Of String)
        words.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program))
        words.AddRange(args)
        Dim info As New ProcessStartInfo("mono", String.Join(" ", words.Select(Function(w) """" & w & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.WorkingDirectory = Root
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Local("registry")
        info.EnvironmentVariables("HOME") = Local("home")
        info.EnvironmentVariables("IIS_METABASE") = Local("metabase")
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables.Remove("DISPLAY")
        Using process As Process = Process.Start(info)
            Dim errors = process.StandardError.ReadToEndAsync()
            Dim output As String = process.StandardOutput.ReadToEnd()
            If Not process.WaitForExit(60000) Then process.Kill()
            Return output & errors.Result
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
