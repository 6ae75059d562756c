Imports System.IO
Module SharedFunctions

    ''' <summary>
    ''' The destination folder is created when needed. Without overwrite, an existing destination is
    ''' left as it is and no error is raised. Any failure is rethrown as "CopyFile failed" with the
    ''' cause as the inner exception.
    ''' </summary>
    Public Sub CopyFile(ByVal source As String, ByVal destination As String, Optional ByVal overwrite As Boolean = False)
        Try

            Dim DestPath As String = Path.GetDirectoryName(destination)
            If Directory.Exists(DestPath) = False Then
                Directory.CreateDirectory(DestPath)
            End If

            If overwrite And File.Exists(destination) Then
                File.Delete(destination)
            End If

            If File.Exists(destination) = False Then
                File.Copy(source, destination)
            End If

        Catch ex As Exception
            Throw New Exception("CopyFile failed", ex)
        End Try
    End Sub
    ''' <summary>
    ''' This returns the path actually written. If destination exists, numbered suffixes are tried
    ''' from ".0" upward. For example, when file.dll and file.dll.0 exist, the copy goes to
    ''' file.dll.1.
    ''' </summary>
    Public Function CopyFileUnique(ByVal source As String, ByVal destination As String) As String
        Try
            Dim DestPath As String = Path.GetDirectoryName(destination)
            If Directory.Exists(DestPath) = False Then
                Directory.CreateDirectory(DestPath)
            End If


            If File.Exists(destination) Then
                Dim index As Long = 0
                ' The search stops at index 100 even if that name is taken, and File.Copy then
                ' throws an exception that gets wrapped.
                Do While (File.Exists(destination & "." & index.ToString) = True And index < 100)
                    index = index + 1
                Loop
                destination = destination & "." & index.ToString
            End If

            File.Copy(source, destination)

            Return destination

        Catch ex As Exception
            Throw New Exception("CopyFileUnique", ex)
        End Try
    End Function
End Module
