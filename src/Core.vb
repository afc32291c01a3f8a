''' <summary>
''' Holds the settings for the session once LoadSettings has run. A policy value always takes
''' precedence over the user's saved value.
''' </summary>
Friend Class Core

    Public Shared Property SavedDomainName As String
    Public Shared Property SavedUsername As String
    ''' <summary>
    ''' These defaults only apply until LoadSettings runs.
    ''' </summary>
    Public Shared Property PreLoadUsernames As Boolean = True
    Public Shared Property PreLoadUsernamesOu As String
    Public Shared Property DomainController As String
    Public Shared Property ConfirmPasswords As Boolean = False

    Public Shared Property GpoForceUnlock As Boolean
    Public Shared Property GpoForceEnable As Boolean?
    Public Shared Property GpoForceMustChangePassword As Boolean
    Public Shared Property GpoRemoveExpireOption As Boolean

    Public Shared Property GpoRemoveDisableOption As Boolean

    'Flags to store wether or not certain options have been set via GPO
    Public Shared Property ConfirmPasswordsSetViaGpo As Boolean = False
    Public Shared Property PreLoadUsernamesSetViaGpo As Boolean = False
    Public Shared Property DomainSetViaGpo As Boolean = False
    Public Shared Property DomainControllerSetViaGpo As Boolean = False
    Public Shared Property PreLoadUsernamesOuSetViaGpo As Boolean = False

    ''' <summary>
    ''' The SetViaGpo flags are only ever set to True here, so a second call after a policy is
    ''' removed leaves them True.
    ''' </summary>
    Public Shared Sub LoadSettings()

        'Store Gpo settings
        GpoForceEnable = SettingsEditor.GpoForceEnable
        GpoForceUnlock = SettingsEditor.GpoForceUnlock
        GpoForceMustChangePassword = SettingsEditor.GpoForceMustChangePasswordAtLogon
        GpoRemoveDisableOption = SettingsEditor.GpoRemoveDisableOption
        GpoRemoveExpireOption = SettingsEditor.GpoRemoveExpireOption

        'Store last used username for auto-fill
        SavedUsername = SettingsEditor.LastUsername

        'Get preload usernames option, if set via Gpo use that
        'otherwise use last saved local setting
        Dim GpoPreloadUsernames As Boolean? = SettingsEditor.GpoPreLoadUsernames
        ' Nothing means no policy value, so fall back to the user's saved setting.
        If GpoPreloadUsernames Is Nothing Then
            PreLoadUsernames = SettingsEditor.PreLoadUsernames
        Else
            PreLoadUsernamesSetViaGpo = True
            ' The value is known to be present here, so the conversion to Boolean cannot throw.
            PreLoadUsernames = GpoPreloadUsernames
        End If

        'Get confirm password option, if set via gpo use that
        'otherwise getlast saved local setting
        Dim GpoConfirmPasswords As Boolean? = SettingsEditor.GpoConfirmPasswords
        If GpoConfirmPasswords Is Nothing Then
            ConfirmPasswords = SettingsEditor.ConfirmPasswords
        Else
            ConfirmPasswordsSetViaGpo = True
            ConfirmPasswords = GpoConfirmPasswords
        End If

        'Load Preload usernames OU, use gpo string if it exists, or the last saved local one
        Dim LoadUsernamesOu As String = SettingsEditor.GpoPreLoadUsernamesOu
        ' An empty policy string counts as unset, so the user's saved value applies.
        If String.IsNullOrEmpty(LoadUsernamesOu) Then
            LoadUsernamesOu = SettingsEditor.PreLoadUsernamesOu
        Else
            PreLoadUsernamesOuSetViaGpo = True
        End If

        PreLoadUsernamesOu = LoadUsernamesOu

        'Get the domain name, if forced by Gpo the use it, otherwise use last
        'saved local setting
        Dim NewDomainName As String = SettingsEditor.GpoDomain
        If String.IsNullOrEmpty(NewDomainName) Then
            NewDomainName = SettingsEditor.LastDomainName
        Else
            DomainSetViaGpo = True
        End If
        SavedDomainName = NewDomainName

        'Get the domain controller, if forced by Gpo then use it, otherwise
        'use last saved local setting
        Dim NewDomainController As String = SettingsEditor.GpoDomainController
        If String.IsNullOrEmpty(NewDomainController) Then
            NewDomainController = SettingsEditor.DomainController
        Else
            DomainControllerSetViaGpo = True
        End If
        DomainController = NewDomainController

    End Sub

    ''' <summary>
    ''' When the domain was loaded from policy, the policy domain is written as the user's last
    ''' domain.
    ''' </summary>
    Public Shared Sub SaveDomainName()
        If SavedDomainName Is Nothing Then
            SavedDomainName = String.Empty
        End If
        SettingsEditor.LastDomainName = SavedDomainName
    End Sub

End Class
