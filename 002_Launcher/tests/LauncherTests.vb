''' <summary>
''' Runs the launcher with touch and two sandbox paths, polling for up to ten seconds until the last
''' file appears. It then checks that the path containing a space reached touch as a single
''' argument.
''' </summary>
Public Class LauncherTests
    <Fact>
    Public Sub StartsTheFirstWordWithTheRestAsItsArguments()
        Using sandbox As New MonoSandbox()
            sandbox.Run("Launcher.exe", "touch", sandbox.Local("a b"), sandbox.Local("c"))
            ' Shell does not wait for the program that it starts.
            For tries As Integer = 1 To 100
                If sandbox.Exists("c") Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.True(sandbox.Exists("a b"))
            Assert.True(sandbox.Exists("c"))
            Assert.False(sandbox.Exists("a"))
        End Using
    End Sub
End Class
