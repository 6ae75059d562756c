Imports System.Web
Imports System.DirectoryServices


Module IISVirtualDir
    Public Sub RemoveVirtualDirectory(ByVal VirtualPath As String)

        Dim MyVirtualDir As DirectoryEntry
        Dim Root As DirectoryEntry

        Try
            ' Bind to the IIS root node.
            Root = New DirectoryEntry("IIS://localhost/W3svc/1/root")
            ' RefreshCache forces the bind, so an unreachable IIS exits here silently.
            Root.RefreshCache()

        Catch
            Exit Sub
        End Try

        Try
            MyVirtualDir = FindDirectoryEntry(Root, VirtualPath)
            ' A missing entry leaves MyVirtualDir as Nothing, so Remove throws and is ignored.
            Root.Children.Remove(MyVirtualDir)
            Root.CommitChanges()

        Catch

            ' This directory is not present on the IIS server

        Finally
            Root.Close()
        End Try
    End Sub


    Public Function FindDirectoryEntry(ByVal Root As DirectoryEntry, ByVal Name As String) As DirectoryEntry

        Dim Child As DirectoryEntry

        Try

            For Each Child In Root.Children

                If Child.Name = Name Then
                    Return Child
                End If
                Child.Close()

            Next

        Catch

            ' Unable to locate directory entry

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Creates a Virtual Directory in IIS, or updates an existing one
    ''' </summary>
    Public Sub CreateVirtualDirectory(ByVal VirtualPath As String, ByVal ActualPath As String, Optional ByVal IsApp As Boolean = True, Optional ByVal DefaultPage As String = "default.aspx")

        Dim MyVDir As DirectoryEntry
        Dim Root As DirectoryEntry

        Try

            ' Bind to the IIS root node.
            Root = New DirectoryEntry("IIS://localhost/W3svc/1/root")
            Root.RefreshCache()

        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try


        Try

            ' Add throws when the name already exists; the fallback then reuses the existing entry
            ' so the call updates it.
            MyVDir = Root.Children.Add(VirtualPath, "IIsWebVirtualDir")

        Catch

            Try

                ' This returns Nothing rather than throwing when no match is found, so the
                ' property writes below fail and their error is shown.
                MyVDir = FindDirectoryEntry(Root, VirtualPath)

            Catch ex As Exception

                MsgBox(ex.Message)

                Exit Sub

            End Try

        End Try

        Try

            MyVDir.Properties("AccessRead")(0) = True

            MyVDir.Properties("AccessScript")(0) = True

            ' An entry found by name may be of another schema class, so Path is written only to
            ' virtual directories.
            If MyVDir.SchemaClassName = "IIsWebVirtualDir" Then
                MyVDir.Properties("Path")(0) = ActualPath
            End If

            MyVDir.Properties("DefaultDoc")(0) = DefaultPage

            If IsApp = True Then
                MyVDir.Invoke("AppCreate", True)
                MyVDir.Properties("AppFriendlyName")(0) = VirtualPath
            End If

            MyVDir.CommitChanges()
            Root.CommitChanges()

        Catch ex As Exception

            MsgBox(ex.Message)

        Finally
            If MyVDir IsNot Nothing Then MyVDir.Close()
            Root.Close()
        End Try

    End Sub

End Module
