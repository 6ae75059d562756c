''' <summary>
''' Emits empty assemblies with chosen versions into the sandbox root. It checks that VersionInfo
''' reads the version from a copy it places in the given folder, and that its comparisons order
''' versions part by part.
''' </summary>
Public Class VersionInfoTests
    Private Function MakeAssembly(ByVal sandbox As MonoSandbox, ByVal name As String, ByVal version As String) As String
        Dim assemblyName As New Reflection.AssemblyName(name)
        assemblyName.Version = New Version(version)
        ' Save access with the sandbox root as the directory makes builder.Save write the file
        ' there, which is where the returned path points.
        Dim builder As Reflection.Emit.AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(assemblyName, Reflection.Emit.AssemblyBuilderAccess.Save, sandbox.Root)
        builder.DefineDynamicModule(name, name & ".dll")
        builder.Save(name & ".dll")
        Return Path.Combine(sandbox.Root, name & ".dll")
    End Function

    <Fact>
    Public Sub ReadsTheVersionOfACopyAndComparesVersions()
        Using sandbox As New MonoSandbox()
            Dim older As New Briderix.VersionInfo(MakeAssembly(sandbox, "OlderSample", "1.2.3.4"), sandbox.Local("copies"))
            Dim newer As New Briderix.VersionInfo(MakeAssembly(sandbox, "NewerSample", "1.2.4.0"), sandbox.Local("copies"))
            Assert.Equal("1.2.3.4", older.ToString())
            Assert.True(sandbox.Exists("copies\OlderSample.dll"))
            Assert.True(newer.IsGreaterThan(older))
            Assert.False(older.IsGreaterThan(newer))
            Assert.True(older.IsLessThan(newer))
            Assert.False(newer.IsLessThan(older))
            Assert.False(older.IsEqualTo(newer))
            Assert.True(older.IsEqualTo(older))
            Dim revised As New Briderix.VersionInfo(MakeAssembly(sandbox, "RevisedSample", "1.2.3.40000"), sandbox.Local("copies"))
            Assert.True(revised.IsGreaterThan(older))
        End Using
    End Sub
End Class
