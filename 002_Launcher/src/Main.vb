''' <summary>
''' Splits the process's command line at its first space into a program and its arguments, then
''' starts that program with focus through Shell. Errors are caught; a message box shows one only
''' when a registry debug value turns on verbose mode.
''' </summary>
Module Main
    ''' <summary>
    ''' Set once when the module initializes; while GetVerbose runs this field is still False, so
    ''' its own errors are not shown.
    ''' </summary>
    Dim Verbose As Boolean = GetVerbose()
    Dim LogFileName As String = ""

    <STAThread()> _
    Public Sub Main()
        Try
            Dim sAr() As String
            ' A limit of 2 keeps later spaces in the arguments, e.g. "notepad a b.txt" gives
            ' "notepad" and "a b.txt".
            sAr = Split(Command, " ", 2)
            If sAr.Length > 1 Then
                Launch2(sAr(0), sAr(1))
            Else
                Launch2(sAr(0), "")
            End If
            Application.Exit()
        Catch ex As Exception
            ShowError(ex, "Main1")
        End Try
    End Sub

    Private Function Launch(ByVal Filename As String, ByVal Arguments As String) As Boolean
        Try
            Dim p As Process = New Process
            p.StartInfo.FileName = Filename
            p.StartInfo.Arguments = Arguments
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            p.Start()
        Catch ex As Exception
            ShowError(ex, "Launch")
            Return False
        End Try
        Return True
    End Function
    Private Function Launch2(ByVal Filename As String, ByVal Arguments As String) As Boolean
        Try
            ' An empty argument string leaves a trailing space after the program name.
            Shell(Filename & " " & Arguments, AppWinStyle.NormalFocus)

        Catch ex As Exception
            ShowError(ex, "Launch2")
            Return False
        End Try
        Return True
    End Function

    Private Function GetVerbose() As Boolean
        Try
            Dim Key As Microsoft.Win32.RegistryKey
            Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Briderix\Debug")
            ' Any non-empty Verbose value turns verbose mode on; a missing key leaves Key as
            ' Nothing, and the exception ends in Return False.
            If Not (Key.GetValue("Verbose", "") = "") Then Return True
        Catch ex As Exception
            ShowError(ex, "GetVerbose")
        End Try
        Return False
    End Function

    Private Sub ShowError(ByVal Ex As Exception, ByVal FunctionName As String)
        If Verbose Then
            MsgBox("Error in " & FunctionName & ":" & vbCrLf & Ex.Message)
        End If
    End Sub
End Module
