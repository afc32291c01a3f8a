' Stores and reads the program's settings in the current user's registry hive. User preferences
' live under REG_SETTINGS_PATH_USER and can be read and written. Policy values are only read, from
' REG_SETTINGS_PATH_GPO under the same hive. Every property getter goes through ReadSingleValue,
' which yields an empty string when the key or value is absent, and each getter turns that empty
' result into its own default. Setters go through SaveSingleValue and WriteSingleRegistryValue,
' which write beneath REG_SETTINGS_PATH_USER.
Imports Microsoft.Win32

Public Class SettingsEditor

    ''' <summary>
    ''' This is a shared settable property rather than a constant, so changing it at run time
    ''' redirects every user-setting read and write, while the policy path stays fixed.
    ''' </summary>
    Public Shared Property REG_SETTINGS_PATH_USER As String = "Software\Cjwdev\AccountReset"
    Public Const REG_SETTINGS_PATH_GPO As String = "Software\Policies\Cjwdev\AccountReset"

    ''' <summary>
    ''' An absent value reads as False. The setter stores DWORD 1 or 0, which ReadSingleValue
    ''' returns as "1" or "0" and CBool turns into True or False. A stored string that is neither a
    ''' number nor True/False makes CBool throw.
    ''' </summary>
    Public Shared Property ConfirmPasswords As Boolean
        Get
            Dim Val As String = ReadSingleValue("ConfirmPasswords", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(Val) Then
                Return False
            Else
                Return CBool(Val)
            End If
        End Get
        Set(ByVal value As Boolean)
            ' The flag is stored as a DWORD of 0 or 1, through the Integer overload of
            ' SaveSingleValue, rather than as Boolean text.
            Dim Val As Integer = 0
            If value = True Then
                Val = 1
            End If
            SaveSingleValue("ConfirmPasswords", Val)
        End Set
    End Property

    ''' <summary>
    ''' This uses the same 0/1 encoding as ConfirmPasswords, but an absent value defaults to True
    ''' instead of False.
    ''' </summary>
    Public Shared Property PreLoadUsernames As Boolean
        Get
            Dim Val As String = ReadSingleValue("PreLoadUsernames", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(Val) Then
                Return True
            Else
                Return CBool(Val)
            End If
        End Get
        Set(ByVal value As Boolean)
            Dim Val As Integer = 0
            If value = True Then
                Val = 1
            End If
            SaveSingleValue("PreLoadUsernames", Val)
        End Set
    End Property


    ''' <summary>
    ''' Absent or whitespace-only values read as String.Empty, so callers never receive Nothing. The
    ''' setter likewise turns Nothing into an empty REG_SZ value instead of deleting the value.
    ''' </summary>
    Public Shared Property LastDomainName As String
        Get

            Dim Val As String = ReadSingleValue("LastDomainName", REG_SETTINGS_PATH_USER)

            If String.IsNullOrWhiteSpace(Val) Then
                Return String.Empty
            Else
                Return Val
            End If

        End Get
        Set(ByVal value As String)

            If value Is Nothing Then
                value = String.Empty
            End If

            SaveSingleValue("LastDomainName", value)

        End Set
    End Property


    Public Shared Property LastUsername As String
        Get

            Dim Val As String = ReadSingleValue("LastUsername", REG_SETTINGS_PATH_USER)

            If String.IsNullOrWhiteSpace(Val) Then
                Return String.Empty
            Else
                Return Val
            End If

        End Get
        Set(ByVal value As String)

            If value Is Nothing Then
                value = String.Empty
            End If

            SaveSingleValue("LastUsername", value)

        End Set
    End Property


    ''' <summary>
    ''' This shares the value name DomainController with GpoDomainController, but it is read from
    ''' and written to the user path only.
    ''' </summary>
    Public Shared Property DomainController As String
        Get
            Dim Val As String = ReadSingleValue("DomainController", REG_SETTINGS_PATH_USER)

            If String.IsNullOrWhiteSpace(Val) Then
                Return String.Empty
            Else
                Return Val
            End If
        End Get
        Set(ByVal value As String)

            If value Is Nothing Then
                value = String.Empty
            End If

            SaveSingleValue("DomainController", value)

        End Set
    End Property


    Public Shared Property PreLoadUsernamesOu As String
        Get
            Dim Val As String = ReadSingleValue("PreLoadUsernamesOu", REG_SETTINGS_PATH_USER)

            If String.IsNullOrWhiteSpace(Val) Then
                Return String.Empty
            Else
                Return Val
            End If
        End Get
        Set(ByVal value As String)

            If value Is Nothing Then
                value = String.Empty
            End If

            SaveSingleValue("PreLoadUsernamesOu", value)
        End Set
    End Property


    ''' <summary>
    ''' Returns Nothing when policy has not set the value, so a caller can tell "not set" apart from
    ''' an explicit False and fall back to the user setting.
    ''' </summary>
    Public Shared ReadOnly Property GpoConfirmPasswords As Boolean?
        Get
            Dim Val As String = ReadSingleValue("ConfirmPasswords", REG_SETTINGS_PATH_GPO)
            If String.IsNullOrEmpty(Val) Then
                Return Nothing
            Else
                Return CBool(Val)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property GpoPreLoadUsernames As Boolean?
        Get
            Dim Val As String = ReadSingleValue("PreLoadUsernames", REG_SETTINGS_PATH_GPO)
            If String.IsNullOrEmpty(Val) Then
                Return Nothing
            Else
                Return CBool(Val)
            End If
        End Get
    End Property


    ''' <summary>
    ''' Unlike the nullable policy flags, an absent value here simply reads as False, so "not set"
    ''' and "off" look the same.
    ''' </summary>
    Public Shared ReadOnly Property GpoForceMustChangePasswordAtLogon As Boolean
        Get
            Dim Val As String = ReadSingleValue("ForceMustChangePasswordAtLogon", REG_SETTINGS_PATH_GPO)
            If String.IsNullOrEmpty(Val) Then
                Return False
            Else
                Return CBool(Val)
            End If
        End Get
    End Property


    Public Shared ReadOnly Property GpoForceUnlock As Boolean
        Get
            Dim Val As String = ReadSingleValue("ForceUnlock", REG_SETTINGS_PATH_GPO)
            If String.IsNullOrEmpty(Val) Then
                Return False
            Else
                Return CBool(Val)
            End If
        End Get
    End Property

    ''' <summary>
    ''' This is nullable, so an absent policy value stays distinguishable from an explicit False.
    ''' </summary>
    Public Shared ReadOnly Property GpoForceEnable As Boolean?
        Get
            Dim Val As String = ReadSingleValue("ForceEnable", REG_SETTINGS_PATH_GPO)
            If String.IsNullOrEmpty(Val) Then
                Return Nothing
            Else
                Return CBool(Val)
            End If
        End Get
    End Property


    Public Shared ReadOnly Property GpoRemoveDisableOption As Boolean
        Get
            Dim Val As String = ReadSingleValue("RemoveDisableOption", REG_SETTINGS_PATH_GPO)
            If String.IsNullOrEmpty(Val) Then
                Return False
            Else
                Return CBool(Val)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property GpoRemoveExpireOption As Boolean
        Get
            Dim Val As String = ReadSingleValue("RemoveExpireOption", REG_SETTINGS_PATH_GPO)
            If String.IsNullOrEmpty(Val) Then
                Return False
            Else
                Return CBool(Val)
            End If
        End Get
    End Property


    ''' <summary>
    ''' String policy values return Nothing, not String.Empty, when absent. A whitespace-only value
    ''' passes the IsNullOrEmpty test and is returned as is.
    ''' </summary>
    Public Shared ReadOnly Property GpoDomain As String
        Get
            Dim Val As String = ReadSingleValue("Domain", REG_SETTINGS_PATH_GPO)
            If String.IsNullOrEmpty(Val) Then
                Return Nothing
            Else
                Return Val
            End If
        End Get
    End Property

    Public Shared ReadOnly Property GpoPreLoadUsernamesOu As String
        Get
            ' ReadSingleValue matches value names case-sensitively, so this lookup finds only a
            ' value spelled exactly PreloadUsernamesOu.
            Dim Val As String = ReadSingleValue("PreloadUsernamesOu", REG_SETTINGS_PATH_GPO)
            If String.IsNullOrEmpty(Val) Then
                Return Nothing
            Else
                Return Val
            End If
        End Get
    End Property

    Public Shared ReadOnly Property GpoDomainController As String
        Get
            Dim Val As String = ReadSingleValue("DomainController", REG_SETTINGS_PATH_GPO)
            If String.IsNullOrEmpty(Val) Then
                Return Nothing
            Else
                Return Val
            End If
        End Get
    End Property

#Region "Private Functions"

    ''' <summary>
    ''' The overload chosen by the argument type sets the registry type: a String is written as
    ''' REG_SZ and an Integer as REG_DWORD, which is why the Boolean setters pass 0 or 1.
    ''' </summary>
    Private Shared Sub SaveSingleValue(ByVal ValueName As String, ByVal Value As String)
        WriteSingleRegistryValue(ValueName, Value, RegistryValueKind.String)
    End Sub

    Private Shared Sub SaveSingleValue(ByVal ValueName As String, ByVal Value As Integer)
        WriteSingleRegistryValue(ValueName, Value, RegistryValueKind.DWord)
    End Sub

    Private Shared Sub WriteSingleRegistryValue(ByVal ValueName As String, ByVal Value As Object, ByVal RegType As Microsoft.Win32.RegistryValueKind)
        ' Passing an empty subkey name writes straight into the settings key itself.
        WriteSingleRegistryValue(ValueName, Value, RegType, String.Empty)
    End Sub

    ''' <summary>
    ''' SubKeyName is appended without a separator, so a caller wanting a child key must include the
    ''' leading backslash. For example, "\Lists" gives Software\Cjwdev\AccountReset\Lists.
    ''' </summary>
    Private Shared Sub WriteSingleRegistryValue(ByVal ValueName As String, ByVal Value As Object, ByVal RegType As Microsoft.Win32.RegistryValueKind, ByVal SubKeyName As String)

        Dim RegBase As RegistryKey = Nothing
        Dim RegKey As RegistryKey = Nothing

        Try
            RegBase = Registry.CurrentUser
            ' CreateSubKey opens the key for writing or creates it along with any missing parents,
            ' so the first save on a fresh profile works.
            RegKey = RegBase.CreateSubKey(REG_SETTINGS_PATH_USER & SubKeyName)
            RegKey.SetValue(ValueName, Value, RegType)
        Catch ex As Exception
            ' Any failure is rethrown as an ApplicationException carrying only the message text.
            ' The original exception is not attached as the inner exception.
            Throw New ApplicationException("Error writing to registry: " & ex.Message)
        Finally
            If RegKey IsNot Nothing Then
                RegKey.Close()
            End If
            If RegBase IsNot Nothing Then
                RegBase.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Replaces a key's whole contents with a numbered list of strings. RegistryPath is relative to
    ''' HKEY_CURRENT_USER and is not prefixed with the settings path.
    ''' </summary>
    Private Shared Sub SaveMultiValue(ByVal RegistryPath As String, ByVal ValueList As List(Of String))

        Dim RegBase As RegistryKey = Nothing
        Dim RegKey As RegistryKey = Nothing

        Try

            RegBase = Registry.CurrentUser
            RegKey = RegBase.CreateSubKey(RegistryPath)

            'Clear all existing values
            For Each ValName As String In RegKey.GetValueNames
                ' Existing values are removed first so that items from a longer earlier list do
                ' not survive. For example, saving two items over five leaves no Item3 to Item5.
                RegKey.DeleteValue(ValName)
            Next

            'Loop through our list we're about to save, and write each value
            For i As Integer = 0 To ValueList.Count - 1
                ' In VB, & binds more loosely than +, so i + 1 is added before concatenation:
                ' index 0 becomes Item1 and index 1 becomes Item2. An empty list leaves the key
                ' with no values.
                RegKey.SetValue("Item" & i + 1, ValueList(i), RegistryValueKind.String)
            Next

        Catch ex As Exception
            Throw New ApplicationException("Error writing to registry: " & ex.Message)
        Finally
            If RegKey IsNot Nothing Then
                RegKey.Close()
            End If
            If RegBase IsNot Nothing Then
                RegBase.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the value as text, or String.Empty when the key or the value is absent. A DWORD
    ''' comes back as its decimal digits, so 1 becomes "1".
    ''' </summary>
    Private Shared Function ReadSingleValue(ByVal ValueName As String, ByVal RegistryPath As String) As String

        Dim RegBase As RegistryKey = Nothing
        Dim RegKey As RegistryKey = Nothing

        Try
            RegBase = Registry.CurrentUser
            ' OpenSubKey opens the key read-only and returns Nothing for a missing key instead of
            ' throwing, which the check below relies on.
            RegKey = RegBase.OpenSubKey(RegistryPath)

            'If we don't have the key, just return an empty string
            If (RegKey Is Nothing) OrElse (RegKey.GetValueNames.Contains(ValueName) = False) Then
                Return String.Empty
            End If

            ' The presence check above uses the name array's Contains, which compares exactly and
            ' case-sensitively. The String.Empty default here only covers a value that is present
            ' but holds Nothing.
            Return CStr(RegKey.GetValue(ValueName, String.Empty))

        Catch ex As Exception
            Throw New ApplicationException("Error reading " & ValueName & " setting from registry: " & ex.Message)
        Finally
            If RegKey IsNot Nothing Then
                RegKey.Close()
            End If
            If RegBase IsNot Nothing Then
                RegBase.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Collects the data of every value under RegistryPath in the order GetValueNames returns them.
    ''' The ItemN names are neither parsed nor used for ordering. A missing key gives an empty list
    ''' rather than an error.
    ''' </summary>
    Private Shared Function ReadMultiValue(ByVal RegistryPath As String) As List(Of String)

        Dim RegBase As RegistryKey = Nothing
        Dim RegKey As RegistryKey = Nothing

        Try
            RegBase = Registry.CurrentUser
            RegKey = RegBase.OpenSubKey(RegistryPath)

            Dim ReturnVal As New List(Of String)

            If RegKey IsNot Nothing Then
                For Each ValName As String In RegKey.GetValueNames
                    ' CStr turns DWORD values into their digits, so a key holding mixed types
                    ' still yields only strings.
                    ReturnVal.Add(CStr(RegKey.GetValue(ValName)))
                Next
            End If

            Return ReturnVal

        Catch ex As Exception
            Throw New ApplicationException("Error reading from " & RegistryPath & " : " & ex.Message)
        Finally
            If RegKey IsNot Nothing Then
                RegKey.Close()
            End If
            If RegBase IsNot Nothing Then
                RegBase.Close()
            End If
        End Try

    End Function

#End Region

End Class
