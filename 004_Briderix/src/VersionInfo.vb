Imports System.IO
Public Class VersionInfo

        Private m_Major As Integer = 0
        Private m_Minor As Integer = 0
        Private m_Build As Integer = 0
        Private m_Revision As Integer = 0
        Private m_VersionString As String = ""
        Private m_FullName As String = ""
        ''' <summary>
        ''' The DLL is copied under a unique name in TempPath, and the version is read from that
        ''' copy's AssemblyName rather than from DllPath.
        ''' </summary>
        Public Sub New(ByVal DllPath As String, _
        ByVal TempPath As String)

            Dim asm As System.Reflection.AssemblyName
            Dim Sa() As String

            If Directory.Exists(TempPath) = False Then
                Directory.CreateDirectory(TempPath)
            End If
            TempPath = TempPath & "\" & Path.GetFileName(DllPath)
            TempPath = Briderix.CopyFileUnique(DllPath, TempPath)

            asm = System.Reflection.AssemblyName.GetAssemblyName(TempPath)
            m_FullName = asm.FullName
            Sa = asm.FullName.Replace("Version=", Chr(0)).Split(Chr(0))
            Sa = Sa(1).Split(CChar(","))
            m_VersionString = Sa(0)

            ' Four dot-separated numbers are required, and a shorter version string makes the
            ' indexing below throw.
            Sa = m_VersionString.Split(CChar("."))
            m_Major = Convert.ToInt32(Sa(0))
            m_Minor = Convert.ToInt32(Sa(1))
            m_Build = Convert.ToInt32(Sa(2))
            m_Revision = Convert.ToInt32(Sa(3))

        End Sub
        ''' <summary>
        ''' This returns only the dotted version text, not FullName.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return m_VersionString
        End Function

        Public ReadOnly Property Major() As Integer
            Get
                Return m_Major
            End Get
        End Property

        Public ReadOnly Property Minor() As Integer
            Get
                Return m_Minor
            End Get
        End Property

        Public ReadOnly Property Build() As Integer
            Get
                Return m_Build
            End Get
        End Property

        Public ReadOnly Property Revision() As Integer
            Get
                Return m_Revision
            End Get
        End Property

        Public Function IsGreaterThan(ByVal compareVersion As VersionInfo) As Boolean
            '// Returns TRUE if the Current Version is Greater than the comparison value

            '// Major Version First
            If Me.Major > compareVersion.Major Then Return True
            If Me.Major < compareVersion.Major Then Return False

            '// Minor Version Next
            If Me.Minor > compareVersion.Minor Then Return True
            If Me.Minor < compareVersion.Minor Then Return False

            '// Build (third digit) Num
            If Me.Build > compareVersion.Build Then Return True
            If Me.Build < compareVersion.Build Then Return False

            '// Build (fourth and last digit) Num
            If Me.Revision > compareVersion.Revision Then Return True
            If Me.Revision < compareVersion.Revision Then Return False

            Return False
        End Function
        ''' <summary>
        ''' This mirrors IsGreaterThan with the comparisons reversed, so equal versions give False
        ''' here too.
        ''' </summary>
        Public Function IsLessThan(ByVal compareVersion As VersionInfo) As Boolean
            '// Returns TRUE if the Current Version is Less than the comparison value

            '// Major Version First
            If Me.Major < compareVersion.Major Then Return True
            If Me.Major > compareVersion.Major Then Return False

            '// Minor Version Next
            If Me.Minor < compareVersion.Minor Then Return True
            If Me.Minor > compareVersion.Minor Then Return False

            '// Build (third digit) Num
            If Me.Build < compareVersion.Build Then Return True
            If Me.Build > compareVersion.Build Then Return False

            '// Build (fourth and last digit) Num
            If Me.Revision < compareVersion.Revision Then Return True
            If Me.Revision > compareVersion.Revision Then Return False

            Return False
        End Function

        ''' <summary>
        ''' And evaluates all four comparisons, unlike AndAlso, but the result is the same.
        ''' </summary>
        Public Function IsEqualTo(ByVal compareVersion As VersionInfo) As Boolean
            '// Returns TRUE if the Current Version is exactly equal to the Comparison value
            If Me.Major = compareVersion.Major _
            And Me.Minor = compareVersion.Minor _
            And Me.Build = compareVersion.Build _
            And Me.Revision = compareVersion.Revision Then Return True
            Return False
        End Function
        Public ReadOnly Property FullName() As String
            Get
                Return m_FullName
            End Get
        End Property
End Class
