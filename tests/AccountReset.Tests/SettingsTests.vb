Imports Microsoft.Win32
Imports Xunit

' The tests share the registry and Core's Shared state, so none may run beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Saves settings the way Domain Settings does and loads them the way the program's start does.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' Kept apart from the real settings key so that running the tests never touches the user's own
    ''' saved values.
    ''' </summary>
    Private Const TEST_PATH As String = "Software\AccountResetTests"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor runs before every test and
    ''' points the settings editor at the test key.
    ''' </summary>
    Public Sub New()
        SettingsEditor.REG_SETTINGS_PATH_USER = TEST_PATH
        ' Clears anything an earlier run left behind, so each test starts from an empty registry
        ' and default Core flags.
        Dispose()
    End Sub

    ''' <summary>
    ''' xUnit calls this after each test. Passing False lets the deletes succeed when a key is
    ''' already gone, and the Core flags are reset because they are Shared and would otherwise carry
    ''' into the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(TEST_PATH, False)
        Registry.CurrentUser.DeleteSubKeyTree(SettingsEditor.REG_SETTINGS_PATH_GPO, False)
        Core.DomainSetViaGpo = False
        Core.DomainControllerSetViaGpo = False
        Core.PreLoadUsernamesSetViaGpo = False
        Core.ConfirmPasswordsSetViaGpo = False
        Core.PreLoadUsernamesOuSetViaGpo = False
    End Sub

    ''' <summary>
    ''' CreateSubKey opens the policy key or creates it when absent; an Integer value is stored as a
    ''' DWORD.
    ''' </summary>
    Private Shared Sub SetPolicy(ByVal Name As String, ByVal Value As Object)
        Using PolicyKey As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsEditor.REG_SETTINGS_PATH_GPO)
            PolicyKey.SetValue(Name, Value)
        End Using
    End Sub

    <Fact>
    Public Sub DomainSettingsSavedAreLoadedAtNextStart()
        ' A load from an empty registry shows the defaults: preloading on, confirmation off and no
        ' domain.
        Core.LoadSettings()
        Assert.True(Core.PreLoadUsernames)
        Assert.False(Core.ConfirmPasswords)
        Assert.Equal(String.Empty, Core.SavedDomainName)

        SettingsEditor.LastDomainName = "corp.example"
        SettingsEditor.LastUsername = "CORP\admin"
        SettingsEditor.DomainController = "dc1.corp.example"
        SettingsEditor.PreLoadUsernames = False
        SettingsEditor.ConfirmPasswords = True
        SettingsEditor.PreLoadUsernamesOu = "OU=Staff,DC=corp,DC=example"
        ' This second load reads back what the SettingsEditor setters wrote, the same path a fresh
        ' start takes.
        Core.LoadSettings()

        Assert.Equal("corp.example", Core.SavedDomainName)
        Assert.Equal("CORP\admin", Core.SavedUsername)
        Assert.Equal("dc1.corp.example", Core.DomainController)
        Assert.False(Core.PreLoadUsernames)
        Assert.True(Core.ConfirmPasswords)
        Assert.Equal("OU=Staff,DC=corp,DC=example", Core.PreLoadUsernamesOu)
        Assert.False(Core.DomainSetViaGpo)
    End Sub

    <Fact>
    Public Sub PolicyValuesWinOverTheUsers()
        SettingsEditor.LastDomainName = "user.example"
        SettingsEditor.DomainController = "dc.user.example"
        SettingsEditor.PreLoadUsernamesOu = "OU=User"
        SettingsEditor.PreLoadUsernames = True
        SettingsEditor.ConfirmPasswords = False
        SetPolicy("Domain", "gpo.example")
        SetPolicy("DomainController", "dc.gpo.example")
        SetPolicy("PreloadUsernamesOu", "OU=Gpo")
        ' Policy DWORDs map 0 to False and 1 to True.
        SetPolicy("PreLoadUsernames", 0)
        SetPolicy("ConfirmPasswords", 1)
        Core.LoadSettings()

        Assert.Equal("gpo.example", Core.SavedDomainName)
        Assert.Equal("dc.gpo.example", Core.DomainController)
        Assert.Equal("OU=Gpo", Core.PreLoadUsernamesOu)
        Assert.False(Core.PreLoadUsernames)
        Assert.True(Core.ConfirmPasswords)
        Assert.True(Core.DomainSetViaGpo AndAlso Core.DomainControllerSetViaGpo AndAlso Core.PreLoadUsernamesOuSetViaGpo AndAlso Core.PreLoadUsernamesSetViaGpo AndAlso Core.ConfirmPasswordsSetViaGpo)
    End Sub

    <Fact>
    Public Sub EmptyPolicyStringLeavesTheUsersValue()
        SettingsEditor.LastDomainName = "user.example"
        ' An empty policy string counts as unset, so the user's domain stays and the policy flag
        ' remains False.
        SetPolicy("Domain", String.Empty)
        Core.LoadSettings()

        Assert.Equal("user.example", Core.SavedDomainName)
        Assert.False(Core.DomainSetViaGpo)
    End Sub

    <Fact>
    Public Sub ForcedOptionPoliciesReachCore()
        Core.LoadSettings()
        Assert.False(Core.GpoForceUnlock)
        ' GpoForceEnable is nullable: Nothing means no policy, unlike an explicit 0.
        Assert.Null(Core.GpoForceEnable)

        SetPolicy("ForceUnlock", 1)
        ' A policy of 0 yields False rather than Nothing, which tells "forced off" apart from "not
        ' forced".
        SetPolicy("ForceEnable", 0)
        SetPolicy("ForceMustChangePasswordAtLogon", 1)
        SetPolicy("RemoveDisableOption", 1)
        SetPolicy("RemoveExpireOption", 1)
        Core.LoadSettings()

        Assert.True(Core.GpoForceUnlock)
        Assert.Equal(False, Core.GpoForceEnable)
        Assert.True(Core.GpoForceMustChangePassword)
        Assert.True(Core.GpoRemoveDisableOption)
        Assert.True(Core.GpoRemoveExpireOption)
    End Sub

    <Fact>
    Public Sub FindUsersReturnsNothingWithoutADomain()
        ' With an empty domain name, FindUsers is expected to return an empty result rather than
        ' throw.
        Assert.Empty(New AccountUnlocker().FindUsers(String.Empty))
    End Sub

End Class
