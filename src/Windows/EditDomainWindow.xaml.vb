' Lets the user edit the domain connection settings in a dialog and closes with DialogResult True
' on OK or False on Cancel. Window_Loaded fills the controls from the Domain, Username and
' Password properties and from values on Core, and greys out each option that Core reports as set
' via GPO. OKBtn_Click writes the edited values back to Core and persists them through
' SettingsEditor, skipping the same GPO-controlled options so they are never overwritten. The two
' browse buttons open domain and container pickers whose results land only in text boxes until OK
' is pressed.
Imports System.Windows
Imports System.DirectoryServices.AccountManagement
Imports Cjwdev.ActiveDirectory

''' <summary>
''' Interaction logic for EditDomainWindow.xaml
''' </summary>
Public Class EditDomainWindow
    Inherits Window

#Region "Construction"
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region "Properties"
    Public Property Domain As String
    Public Property Username As String
    Public Property Password As String
#End Region

#Region "UI Handlers"
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        'Validate input

        'If the user wants to use alternate credentials, ensure the username has been provided
        If UseAltCredChk.IsChecked Then
            If String.IsNullOrWhiteSpace(UsernameBox.Text) Then
                MessageBox.Show("Please enter a username or select to use your current logon credentials for AD connections", "No Username Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            Else
                Username = UsernameBox.Text
                Password = PassBox.Password
            End If
        Else
            Username = Nothing
            Password = Nothing
        End If

        'Save the new settings
        Try
            ' Each block below is guarded by its matching SetViaGpo flag, mirroring the controls
            ' disabled in Window_Loaded. If any step throws, the remaining steps are skipped but
            ' the dialog still closes with DialogResult True.
            If Not Core.DomainSetViaGpo Then
                Domain = DomainBox.Text
                SettingsEditor.LastDomainName = Domain
                Core.SavedDomainName = Domain
            End If

            If Not Core.DomainControllerSetViaGpo Then
                ' If() turns an indeterminate checkbox into False, so a custom controller is used
                ' only when the box is checked and the text is non-blank. Otherwise an empty
                ' string is stored, which Window_Loaded reads as "no controller set".
                If If(DomainControllerChk.IsChecked, False) AndAlso Not String.IsNullOrWhiteSpace(DomainControllerBox.Text) Then
                    Core.DomainController = DomainControllerBox.Text
                Else
                    Core.DomainController = String.Empty
                End If
                SettingsEditor.DomainController = Core.DomainController
            End If

            If Not Core.PreLoadUsernamesSetViaGpo Then
                Core.PreLoadUsernames = PreLoadUsernamesChk.IsChecked
                SettingsEditor.PreLoadUsernames = Core.PreLoadUsernames
            End If

            If Not Core.ConfirmPasswordsSetViaGpo Then
                Core.ConfirmPasswords = ConfirmPasswordsChk.IsChecked
                SettingsEditor.ConfirmPasswords = Core.ConfirmPasswords
            End If

            ' The OU text is kept only while the limit box is checked; unchecking stores an empty
            ' string, so an old path is cleared rather than kept.
            If Not Core.PreLoadUsernamesOuSetViaGpo Then
                'OU
                If LimitUsernameChk.IsChecked Then
                    Core.PreLoadUsernamesOu = OuPathBox.Text
                Else
                    Core.PreLoadUsernamesOu = String.Empty
                End If
                SettingsEditor.PreLoadUsernamesOu = Core.PreLoadUsernamesOu
            End If

            'Username
            'Password is not saved to the registry for security purposes
            If Username Is Nothing Then Username = String.Empty
            ' Username was normalised to an empty string just above, so callers read "" rather
            ' than Nothing when current logon credentials are chosen. Window_Loaded's
            ' IsNullOrEmpty test treats both the same way.
            SettingsEditor.LastUsername = Username
        Catch ex As Exception
            MessageBox.Show("Error saving settings to registry: " & ex.Message & vbNewLine & "As a result, these settings may not be correctly loaded again when you re-launch the application", "Error Saving Domain Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        'Done: close the dialog
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Reads the Domain, Username and Password properties, so the caller must set them before
    ''' ShowDialog for the fields to be pre-filled.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Pre-load options
        PreLoadUsernamesChk.IsChecked = Core.PreLoadUsernames
        ConfirmPasswordsChk.IsChecked = Core.ConfirmPasswords

        'Pre-load the domain details
        DomainBox.Text = Domain

        'Get the most recent credentials
        If Not String.IsNullOrEmpty(Username) Then
            UseAltCredChk.IsChecked = True
            UsernameBox.Text = Username
            PassBox.Password = Password
        End If

        If Not String.IsNullOrEmpty(Core.DomainController) Then
            DomainControllerChk.IsChecked = True
            DomainControllerBox.Text = Core.DomainController
        End If

        If Not String.IsNullOrEmpty(Core.PreLoadUsernamesOu) Then
            LimitUsernameChk.IsChecked = True
            OuPathBox.Text = Core.PreLoadUsernamesOu
        End If

        ' Disabling these controls matches OKBtn_Click, which ignores their values when the
        ' setting comes from GPO.
        If Core.DomainSetViaGpo Then
            DomainBox.IsEnabled = False
            DomainBrowseBtn.IsEnabled = False
        End If
        If Core.ConfirmPasswordsSetViaGpo Then ConfirmPasswordsChk.IsEnabled = False
        If Core.DomainControllerSetViaGpo Then DomainControllerChk.IsEnabled = False
        If Core.PreLoadUsernamesSetViaGpo Then PreLoadUsernamesChk.IsEnabled = False
        If Core.PreLoadUsernamesOuSetViaGpo Then
            LimitUsernameChk.IsEnabled = False
            OuPathBox.IsEnabled = False
            OuBrowseBtn.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Only the text box changes here; nothing is saved until OK is pressed.
    ''' </summary>
    Private Sub DomainBrowseBtn_Click(sender As Object, e As RoutedEventArgs) Handles DomainBrowseBtn.Click
        Dim DialogWindow As New Dialogs.SelectDomainDialog
        DialogWindow.IncludeLocalComputer = False
        If DialogWindow.ShowDialog Then
            'Update the settings page
            DomainBox.Text = DialogWindow.SelectedDomainName
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        DialogResult = False
    End Sub
#End Region

#Region "Folder Browsing"
    'Folder browsing
    Private Sub OuBrowseBtn_Click(sender As Object, e As RoutedEventArgs) Handles OuBrowseBtn.Click
        ' Uses the unsaved values currently in the text boxes, so the user can browse OUs for a
        ' domain or account they have only just typed in.
        Try
            'Alert if the domain details aren't provided
            If String.IsNullOrWhiteSpace(DomainBox.Text) Then
                MessageBox.Show("Please specify a domain first", "No Domain Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If

            'Open a dialog to let the user select and filter usernames in this OU
            Dim OuDialog As New Dialogs.SelectContainerDialog
            OuDialog.Title = "Please select an OU or container"
            OuDialog.DomainName = DomainBox.Text

            ' Repeats OKBtn_Click's check. When alternate credentials are off, the picker's
            ' Username and Password are left unset.
            If UseAltCredChk.IsChecked Then
                If String.IsNullOrWhiteSpace(UsernameBox.Text) Then
                    MessageBox.Show("Please enter a username or select to use your current logon credentials for AD connections", "No Username Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                Else
                    OuDialog.Username = UsernameBox.Text
                    OuDialog.Password = PassBox.Password
                End If
            End If

            ' ShowDialog returns a nullable Boolean, and a Nothing result counts as False, leaving
            ' the OU path unchanged.
            If OuDialog.ShowDialog() Then OuPathBox.Text = OuDialog.SelectedContainer

        Catch ex As Exception
            MessageBox.Show("Error encountered: " & ex.Message, "Error Encountered", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region

End Class
