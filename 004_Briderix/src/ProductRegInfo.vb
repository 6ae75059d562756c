Imports Microsoft.Win32
Public Class ProductRegInfo

    ''' <summary>
    ''' MainKey is assigned MAINKEY_TCP in the constructor, and GetMainKey opens this subkey for
    ''' every registry read and write; MAINKEY_WEB is not selected anywhere in this class.
    ''' </summary>
    Dim MainKey As String = ""
    Const MAINKEY_TCP As String = "Software\Briderix\PowerTCP\License"
    Const MAINKEY_WEB As String = "Software\Briderix\PowerWEB\License"
    Dim m_Name As String = ""
    Dim m_ActualName As String = ""
    Dim m_DependentComponents() As String
    Dim m_LocalMachine As Boolean

    ''' <summary>
    ''' ActualName names the registry value that marks a registered copy and defaults to Name when
    ''' empty. A trial constructor removes that marker and stamps the trial values, and a non-trial
    ''' one deletes the trial values. The fields are assigned before those calls because GetMainKey
    ''' and the loops read m_LocalMachine and m_DependentComponents.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal DependentComponents() As String, ByVal LocalMachine As Boolean, ByVal IsTrial As Boolean, Optional ByVal ActualName As String = "")

        m_ActualName = ActualName
        If m_ActualName = "" Then
            m_ActualName = Name
        End If

        MainKey = MAINKEY_TCP

        m_LocalMachine = LocalMachine

        m_Name = Name
        m_DependentComponents = DependentComponents

        If IsTrial Then
            ClearRegistered()
            InitTrials()
        Else
            ClearTrials()
        End If

    End Sub

    Private Sub ClearTrials()
        Dim Key As RegistryKey = GetMainKey(True)
        If Key Is Nothing Then Exit Sub
        ' Each deletion has its own Try, so one failing value does not stop the others from being
        ' removed.
        For Each LicenseKey As String In m_DependentComponents
            Try
                If Key.GetValue(LicenseKey) IsNot Nothing Then
                    Key.DeleteValue(LicenseKey)
                End If
            Catch
            End Try
        Next
    End Sub

    Private Sub ClearRegistered()
        Dim Key As RegistryKey = GetMainKey(True)
        If Key Is Nothing Then Exit Sub
        Try
            If Key.GetValue(m_ActualName) IsNot Nothing Then
                Key.DeleteValue(m_ActualName)
            End If
        Catch
        End Try
    End Sub

    Public ReadOnly Property Registered() As Boolean
        Get
            Dim Key As RegistryKey = GetMainKey()
            If Key Is Nothing Then Return False
            ' The default "" makes a missing value compare as empty, so any non-empty string
            ' counts as registered.
            If Key.GetValue(m_ActualName, "") <> "" Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The trial lasts 32 days from the stored start ticks. For example, 10.5 days elapsed leaves
    ''' 21.5 days. With no stamp, GetTicks gives 0, the start is year 1, and the result is zero.
    ''' </summary>
    Public ReadOnly Property RemainingTimeSpan() As TimeSpan
        Get
            Dim ticks As Long = GetTicks()
            Dim StartDate As New Date(Convert.ToInt64(ticks, System.Globalization.CultureInfo.InvariantCulture))
            Dim TimeElapsed As TimeSpan
            TimeElapsed = DateTime.Now.Subtract(StartDate)
            ' Days is truncated to whole days. An elapsed time that is negative (the clock is
            ' earlier than the stamp) or at least 32 days counts as expired.
            If TimeElapsed.Days >= 32 Or TimeElapsed.Days < 0 Then Return New TimeSpan(0)
            ' Any time in the 31st day returns exactly one day rather than the fractional
            ' remainder.
            If TimeElapsed.Days = 31 Then Return New TimeSpan(1, 0, 0, 0)
            Dim TotTime As New TimeSpan(32, 0, 0, 0)
            Return TotTime.Subtract(TimeElapsed)
        End Get
    End Property

    ''' <summary>
    ''' Write requests use CreateSubKey, which opens or creates the key. Read requests use
    ''' OpenSubKey, which returns Nothing when the key is absent, so every caller checks for
    ''' Nothing. m_LocalMachine picks the machine-wide hive or the per-user hive.
    ''' </summary>
    Private Function GetMainKey(Optional ByVal CanWrite As Boolean = False) As RegistryKey
        If m_LocalMachine Then
            If CanWrite Then
                Return Registry.LocalMachine.CreateSubKey(MainKey)
            Else
                Return Registry.LocalMachine.OpenSubKey(MainKey)
            End If
        Else
            If CanWrite Then
                Return Registry.CurrentUser.CreateSubKey(MainKey)
            Else
                Return Registry.CurrentUser.OpenSubKey(MainKey)
            End If
        End If
    End Function

    Public ReadOnly Property Name() As String
        Get
            ' The name is exposed only when the product is registered or some trial stamp can be
            ' read.
            If Registered Then Return m_Name
            If GetTicks() > 0 Then Return m_Name
            Return ""
        End Get
    End Property
    Public ReadOnly Property DependentComponents() As String()
        Get
            Return m_DependentComponents
        End Get
    End Property

    ''' <summary>
    ''' Stamps are a two-character prefix followed by the tick digits. The first component whose
    ''' value parses wins. A missing value gives "", whose Substring(2) throws and is skipped. If
    ''' none parse, the result is 0.
    ''' </summary>
    Private Function GetTicks() As Long
        Dim LicenseKey As String
        Dim ticks As Long
        Dim Key As RegistryKey = GetMainKey()
        If Key Is Nothing Then Return 0
        For Each LicenseKey In m_DependentComponents
            Try
                ticks = Convert.ToInt64(Key.GetValue(LicenseKey, "").Substring(2))
                Exit For
            Catch
            End Try
        Next
        Return ticks
    End Function

    Public Function RemainingResets() As Integer
        'Returns 0 if the reset count is invalid.
        'Returns 1 if remaining resets can be used to undo a trial timeout
        'Returns 2 if the temp reset password can be used (use last reset, but default system time must be valid)

        Dim LicenseKey As String
        Dim isValid As String
        Dim phrase As String
        Dim Key As RegistryKey = GetMainKey()
        If Key Is Nothing Then Return 0
        For Each LicenseKey In m_DependentComponents
            Try
                isValid = CType(Key.GetValue(LicenseKey, ""), String)
                If isValid <> "" Then
                    ' Only the second character is checked. A value whose second character is
                    ' neither "-" nor ":", such as a "T*" stamp, falls through to the next
                    ' component.
                    phrase = isValid.Substring(1, 1)
                    If phrase = "-" Then
                        Return 2
                    ElseIf phrase = ":" Then
                        Return 1
                    End If
                End If
            Catch
            End Try
        Next
        Return 0

    End Function

    ''' <summary>
    ''' Every component is restamped with the current time, and the prefix records which reset was
    ''' spent. A "-" stamp becomes "T:", so the next check returns 1. A ":" stamp becomes "T*",
    ''' which RemainingResets reports as 0.
    ''' </summary>
    Public Function Reset() As Boolean
        'Use only after testing the resetcount via the RemainingResets function
        Dim ResetCount As Integer = RemainingResets()
        If ResetCount = 0 Then
            Return False
        End If

        Dim Key As RegistryKey = GetMainKey(True)
        Dim TickValue As String
        If ResetCount = 2 Then
            TickValue = "T:" & Date.Now.Ticks.ToString
        Else
            TickValue = "T*" & Date.Now.Ticks.ToString
        End If

        Dim Success As Boolean
        Try
            For Each LicenseKey As Object In Me.DependentComponents
                Key.SetValue(CStr(LicenseKey), TickValue)
            Next

            Success = True
        Catch
        End Try
        ' Any SetValue failure is caught and leaves Success False.
        Return Success

    End Function

    ''' <summary>
    ''' IsNewKey turns False as soon as one component has no value, and only then are all components
    ''' stamped "T-" with the current time. When every component already holds a value, the existing
    ''' stamps are kept.
    ''' </summary>
    Private Sub InitTrials()
        'Set initial trial timestamp
        Dim Key As RegistryKey = GetMainKey(True)
        Try
            Dim IsNewKey As Boolean = True
            Dim LicenseKey As Object
            For Each LicenseKey In Me.DependentComponents
                If Key.GetValue(CStr(LicenseKey), "") = "" Then
                    IsNewKey = False
                    Exit For
                End If
            Next
            If Not IsNewKey Then
                For Each LicenseKey In Me.DependentComponents
                    Key.SetValue(CStr(LicenseKey), "T-" & Date.Now.Ticks.ToString)
                Next
            End If
        Catch
        End Try
    End Sub
End Class
