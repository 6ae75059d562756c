' Stand-in for System.DirectoryServices as Briderix's IISVirtualDir.vb reaches IIS's metabase, for
' running under Mono, whose System.DirectoryServices speaks only LDAP. It serves IIS://localhost/...
' from a metabase kept on disk: one folder per entry below the folder that the IIS_METABASE
' environment variable names (by default .iis-metabase in the home folder), and in each entry's
' folder a plain text file, properties.txt, that holds "[SchemaClassName]" and then one
' "Name=Value" line for each value.

''' <summary>
''' One metabase entry, such as IIS://localhost/W3svc/1/root or a virtual directory below it.
''' </summary>
Public Class DirectoryEntry
    Private Const ServedPrefix As String = "IIS://localhost/"
    Private Const PropertiesFile As String = "properties.txt"
    Private ReadOnly m_Path As String
    Private m_SchemaClassName As String = ""
    Private m_Properties As PropertyCollection

    Public Sub New(ByVal path As String)
        m_Path = path.TrimEnd("/"c)
    End Sub

    Friend Sub New(ByVal path As String, ByVal schemaClassName As String)
        Me.New(path)
        m_SchemaClassName = schemaClassName
        m_Properties = New PropertyCollection()
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_Path.Substring(m_Path.LastIndexOf("/"c) + 1)
        End Get
    End Property

    Public ReadOnly Property SchemaClassName() As String
        Get
            Load()
            Return m_SchemaClassName
        End Get
    End Property

    Public ReadOnly Property Properties() As PropertyCollection
        Get
            Load()
            Return m_Properties
        End Get
    End Property

    Public ReadOnly Property Children() As DirectoryEntries
        Get
            Return New DirectoryEntries(Me)
        End Get
    End Property

    Friend Function ChildPath(ByVal childName As String) As String
        Return m_Path & "/" & childName
    End Function

    ''' <summary>
    ''' The entry's folder in the metabase. Any path outside IIS://localhost/ throws, as an
    ''' unreachable server would.
    ''' </summary>
    Friend ReadOnly Property Folder() As String
        Get
            If Not m_Path.StartsWith(ServedPrefix, StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Only " & ServedPrefix & "... is served here, not " & m_Path)
            End If
            Dim root As String = Environment.GetEnvironmentVariable("IIS_METABASE")
            If String.IsNullOrEmpty(root) Then
                root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".iis-metabase")
            End If
            Return Path.Combine(root, m_Path.Substring(ServedPrefix.Length).Replace("/"c, Path.DirectorySeparatorChar))
        End Get
    End Property

    ''' <summary>
    ''' Binds to the entry and reads it again from the metabase, dropping uncommitted changes.
    ''' </summary>
    Public Sub RefreshCache()
        m_Properties = Nothing
        Load()
    End Sub

    Private Sub Load()
        If m_Properties IsNot Nothing Then Exit Sub
        Dim loaded As New PropertyCollection()
        Dim file As String = Path.Combine(Folder, PropertiesFile)
        If IO.File.Exists(file) Then
            For Each line As String In IO.File.ReadAllLines(file)
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    m_SchemaClassName = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    loaded(line.Substring(0, line.IndexOf("="c))).Values.Add(line.Substring(line.IndexOf("="c) + 1))
                End If
            Next
        End If
        m_Properties = loaded
    End Sub

    ''' <summary>
    ''' AppCreate(inProcess) makes the entry the root of an application, which runs in the web
    ''' server's process when inProcess is True. No other method is served.
    ''' </summary>
    Public Function Invoke(ByVal methodName As String, ByVal ParamArray args() As Object) As Object
        If methodName <> "AppCreate" Then Throw New NotSupportedException("Method " & methodName & " is not served here.")
        Properties("AppRoot")(0) = "/LM/" & m_Path.Substring(ServedPrefix.Length)
        Properties("AppIsolated")(0) = If(CBool(args(0)), 0, 2)
        Return Nothing
    End Function

    Public Sub CommitChanges()
        Load()
        Dim lines As New List(Of String)
        lines.Add("[" & m_SchemaClassName & "]")
        For Each propertyName As String In m_Properties.PropertyNames
            For Each value As Object In m_Properties(propertyName).Values
                lines.Add(propertyName & "=" & Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            Next
        Next
        Directory.CreateDirectory(Folder)
        IO.File.WriteAllLines(Path.Combine(Folder, PropertiesFile), lines.ToArray())
    End Sub

    Public Sub Close()
        m_Properties = Nothing
    End Sub
End Class

''' <summary>
''' The entries directly below one entry.
''' </summary>
Public Class DirectoryEntries
    Implements IEnumerable

    Private ReadOnly m_Parent As DirectoryEntry

    Friend Sub New(ByVal parent As DirectoryEntry)
        m_Parent = parent
    End Sub

    ''' <summary>
    ''' Makes a new entry, which is written to the metabase by its CommitChanges. A name that is
    ''' already there throws.
    ''' </summary>
    Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
        Dim child As New DirectoryEntry(m_Parent.ChildPath(name), schemaClassName)
        If Directory.Exists(child.Folder) Then Throw New InvalidOperationException("The entry " & name & " already exists.")
        Return child
    End Function

    ''' <summary>
    ''' Removes the entry and everything below it from the metabase at once.
    ''' </summary>
    Public Sub Remove(ByVal entry As DirectoryEntry)
        Directory.Delete(entry.Folder, True)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim entries As New List(Of DirectoryEntry)
        If Directory.Exists(m_Parent.Folder) Then
            For Each childFolder As String In Directory.GetDirectories(m_Parent.Folder)
                entries.Add(New DirectoryEntry(m_Parent.ChildPath(Path.GetFileName(childFolder))))
            Next
        End If
        Return entries.GetEnumerator()
    End Function
End Class

''' <summary>
''' An entry's properties by name, each with its list of values. Names ignore case, as in IIS.
''' </summary>
Public Class PropertyCollection
    Private ReadOnly m_Values As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

    Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
        Get
            If Not m_Values.ContainsKey(propertyName) Then m_Values(propertyName) = New PropertyValueCollection()
            Return m_Values(propertyName)
        End Get
    End Property

    Friend ReadOnly Property PropertyNames() As ICollection(Of String)
        Get
            Return m_Values.Keys
        End Get
    End Property
End Class

''' <summary>
''' The values of one property. Writing at the index just past the last value adds one.
''' </summary>
Public Class PropertyValueCollection
    Friend ReadOnly Values As New List(Of Object)

    Default Public Property Item(ByVal index As Integer) As Object
        Get
            Return Values(index)
        End Get
        Set(ByVal value As Object)
            If index = Values.Count Then
                Values.Add(value)
            Else
                Values(index) = value
            End If
        End Set
    End Property
End Class
