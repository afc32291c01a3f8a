' Runs the main window of a tool that resets Active Directory user accounts: it reads preferences
' and group policy settings, locks or hides the controls those settings dictate, and then finds
' the domain to work in. Lookups that can be slow run on background threads, and each hands its
' result to a matching Finished method. Each Finished method re-invokes itself on the UI thread
' through the Dispatcher and does nothing if the window is no longer loaded. A single shared
' AccountUnlocker holds the domain, domain controller and credentials used by the username
' pre-load, the account browser and the reset itself. The start button checks the form's input,
' packs the chosen options into a ResetOptions object, disables the window and runs the reset on a
' worker thread.
Imports System.Windows

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow

    ''' <summary>
    ''' Shared by the UI thread and the worker threads; its Domain, DomainController, Username and
    ''' Password are set only on the UI thread.
    ''' </summary>
    Private _Unlocker As New AccountUnlocker
    ''' <summary>
    ''' Set only by the cancel link and read only in InitialDomainNameLoadFinished, where it stops
    ''' the error dialog from being shown.
    ''' </summary>
    Private _LoadUserDomainCancelled As Boolean = False

    ''' <summary>
    ''' Backing list for the username drop down. It raises no change notifications, so every change
    ''' is followed by a Refresh of _PreloadedUsernamesView, and it is only changed on the UI
    ''' thread.
    ''' </summary>
    Private _PreloadedUsernames As New List(Of String)
    Private _PreloadedUsernamesView As System.ComponentModel.ICollectionView

    Private Sub ExitMenuItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub DomainEditLink_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ShowDomainEditWindow()
    End Sub

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ' The default view wraps the plain list, so the combo box can sort it without the list
            ' itself being reordered.
            _PreloadedUsernamesView = System.Windows.Data.CollectionViewSource.GetDefaultView(_PreloadedUsernames)
            ' An empty property name sorts the items by their own value, which here means the
            ' username strings in ascending order.
            Dim Desc As New System.ComponentModel.SortDescription(String.Empty, System.ComponentModel.ListSortDirection.Ascending)
            _PreloadedUsernamesView.SortDescriptions.Add(Desc)
            Me.UsernameBox.ItemsSource = _PreloadedUsernamesView
        Catch ex As Exception
            MessageBox.Show("Error binding username drop down to pre loaded username list: " & ex.Message, "Error Setting Up Binding", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        Try
            ' Settings must be loaded before the group policy checks below, which read the values
            ' this call fills in.
            Core.LoadSettings()
        Catch ex As Exception
            MessageBox.Show("Error loading user preferences and GPO settings from registry: " & ex.Message, "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        If Core.GpoForceMustChangePassword = True Then
            ExpirePwdChk.IsEnabled = False
            ExpirePwdChk.IsChecked = True
        End If

        ' GpoForceEnable has three states. A null value means there is no policy, so the user
        ' chooses; True or False locks the radios to that choice. The lock is skipped when the
        ' whole disabled-state panel is hidden anyway.
        If Core.GpoRemoveDisableOption = False AndAlso Core.GpoForceEnable IsNot Nothing Then
            ChangeDisabledStateChk.IsChecked = True
            ChangeDisabledStateChk.IsEnabled = False
            EnabledRadio.IsEnabled = False
            DisabledRadio.IsEnabled = False

            If Core.GpoForceEnable = True Then
                EnabledRadio.IsChecked = True
            Else
                DisabledRadio.IsChecked = True
            End If
        End If

        If Core.GpoForceUnlock = True Then
            UnlockChk.IsEnabled = False
            UnlockChk.IsChecked = True
        End If

        If Core.GpoRemoveDisableOption = True Then
            Me.DisabledStatePanel.Visibility = Windows.Visibility.Collapsed
        End If

        If Core.GpoRemoveExpireOption = True Then
            Me.ExpirationDatePanel.Visibility = Windows.Visibility.Collapsed
        End If

        If Core.ConfirmPasswords = True Then
            ConfirmPassBox.Visibility = Windows.Visibility.Visible
            ConfirmPassLbl.Visibility = Windows.Visibility.Visible
        End If

        ' The credentials prompt is shown only when a username was saved from an earlier run. If
        ' the prompt is cancelled, _Unlocker's credentials are left as they were.
        If String.IsNullOrEmpty(Core.SavedUsername) = False Then
            'Show the credentials entry window
            Dim CredsDlg As New EnterCredentialsDialog
            CredsDlg.Domain = Core.SavedDomainName
            CredsDlg.Username = Core.SavedUsername

            If CredsDlg.ShowDialog() = True Then
                _Unlocker.Username = CredsDlg.Username
                _Unlocker.Password = CredsDlg.Password

                ' The registry is only written when the user typed a different username, so the
                ' value read next time is the last one actually used.
                If _Unlocker.Username <> Core.SavedUsername Then
                    Try
                        SettingsEditor.LastUsername = _Unlocker.Username
                    Catch ex As Exception
                        MessageBox.Show("Error saving username to registry: " & ex.Message, "Error Saving Username", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End If
            End If
        End If

        ' The domain lookup can block while the network is queried, so it runs off the UI thread.
        ' A saved domain goes straight to InitialDomainNameLoadFinished, which is already on the
        ' UI thread, so that call runs at once.
        If String.IsNullOrWhiteSpace(Core.SavedDomainName) = True Then
            'Start background thread to find user's domain name
            Dim LoadThread As New System.Threading.Thread(AddressOf GetUsersDomainName)
            LoadThread.IsBackground = True
            LoadThread.Start()
        Else
            'Go straight to setting up for new domain name (which makes the UI return to normal, starts the user name pre load, etc)
            InitialDomainNameLoadFinished(Core.SavedDomainName, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the background thread. The Finally ensures InitialDomainNameLoadFinished is always
    ''' reached: on failure it gets an empty domain name and the exception message.
    ''' </summary>
    Private Sub GetUsersDomainName()
        Dim DomainName As String = String.Empty
        Dim ErrorMessage As String = String.Empty

        Try
            DomainName = Cjwdev.ActiveDirectory.DomainInfo.GetLocalDomainName()
        Catch ex As Exception
            ErrorMessage = ex.Message
        Finally
            InitialDomainNameLoadFinished(DomainName, ErrorMessage)
        End Try
    End Sub

    ''' <summary>
    ''' Completes setup once the domain is known. It swaps the cancel link for the edit link,
    ''' configures _Unlocker, starts the username pre-load and saves the domain name as the last one
    ''' used.
    ''' </summary>
    Private Sub InitialDomainNameLoadFinished(ByVal DomainName As String, ByVal ErrorMessage As String)
        If Me.Dispatcher.CheckAccess = False Then
            ' Invoke is synchronous, so the background thread waits here until this method,
            ' including any message box, has finished on the UI thread.
            Me.Dispatcher.Invoke(New Action(Of String, String)(AddressOf InitialDomainNameLoadFinished), DomainName, ErrorMessage)
            Exit Sub
        End If

        ' The window may have closed while the lookup was still running. In that case its controls
        ' are no longer in use, so the result is dropped.
        If Me.IsLoaded = False Then Exit Sub

        Me.CancelDomainLoadLinkText.Visibility = Windows.Visibility.Collapsed
        Me.DomainEditLinkText.Visibility = Windows.Visibility.Visible
        _Unlocker.Domain = DomainName
        _Unlocker.DomainController = Core.DomainController
        UpdateDomainLabel() 'Update the label that shows the domain name

        If Core.PreLoadUsernames = True Then StartUsernamePreLoad()

        'If there was an error encountered while trying to load the user's domain name, and the
        'load was not cancelled by the user, then show an error to the user advising them
        'that they will need to set their domain name before they can begin
        If String.IsNullOrWhiteSpace(ErrorMessage) = False AndAlso _LoadUserDomainCancelled = False Then
            MessageBox.Show("The following error was encountered whilst attempting to bind to the current user's domain: " & ErrorMessage, "Error Locating Domain", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If

        ' The name is saved even when it is empty because the lookup failed, so the next start
        ' finds no saved domain and runs the lookup again.
        Core.SavedDomainName = DomainName
        Try
            Core.SaveDomainName()
        Catch ex As Exception
            MessageBox.Show("Error saving domain name to registry: " & ex.Message, "Error Saving Last Used Domain Name", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    Private Sub StartUsernamePreLoad()
        'Start background thread to pre load the domain's usernames for the drop down control
        Try
            ' Clearing before the thread starts means names from a previous domain disappear at
            ' once, rather than staying in the list until the new load finishes.
            _PreloadedUsernames.Clear() 'Remove any usernames that may already be stored
            _PreloadedUsernamesView.Refresh()

            Dim PreLoadThread As New System.Threading.Thread(AddressOf GetUsernamesFromDomain)
            PreLoadThread.IsBackground = True
            PreLoadThread.Start()
        Catch ex As Exception
            MessageBox.Show("Error refreshing pre loaded username list: " & ex.Message, "Error Refreshing Usernames", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the background thread that StartUsernamePreLoad starts. Passing an empty or missing
    ''' OU makes FindUsers search the whole domain, as the comment below describes.
    ''' </summary>
    Private Sub GetUsernamesFromDomain()
        Try
            'Get all users from either the specified OU or the whole domain if no OU is specified
            Dim Usernames As List(Of String) = _Unlocker.FindUsers(Core.PreLoadUsernamesOu)
            GetUsernamesFinished(Usernames) 'Call load finished function from main thread
        Catch ex As Exception
            'If an error occured then just ignore it - the user will see a error if it's a significant problem when
            'starting an action as in this case the user will type the username in manually when the drop down is empty
        End Try
    End Sub

    Private Sub GetUsernamesFinished(ByVal Usernames As List(Of String))
        If Me.Dispatcher.CheckAccess = False Then
            Me.Dispatcher.Invoke(New Action(Of List(Of String))(AddressOf GetUsernamesFinished), Usernames)
            Exit Sub
        End If

        If Me.IsLoaded = False Then Exit Sub
        ' A null list is ignored, which leaves the drop down as StartUsernamePreLoad left it, that
        ' is, empty.
        If Usernames Is Nothing Then Exit Sub

        'Clear previous usernames before refreshing list
        _PreloadedUsernames.Clear()

        'Add each username in the loaded list to the pre loaded list
        For Each UserName As String In Usernames
            _PreloadedUsernames.Add(UserName)
        Next

        'Update the view on the main thread to show the loaded usernames in the drop down box
        _PreloadedUsernamesView.Refresh()
    End Sub

    ''' <summary>
    ''' The label text comes from _Unlocker.Domain, so it must be called after every change to that
    ''' property.
    ''' </summary>
    Private Sub UpdateDomainLabel()
        If String.IsNullOrWhiteSpace(_Unlocker.Domain) = True Then
            Me.DomainLbl.Text = "No domain specified"
        Else
            Me.DomainLbl.Text = _Unlocker.Domain
        End If
    End Sub

    Private Sub ShowDomainEditWindow()
        Dim EditWindow As New EditDomainWindow
        EditWindow.Domain = _Unlocker.Domain
        EditWindow.Username = _Unlocker.Username
        EditWindow.Password = _Unlocker.Password

        ' The domain is captured before the dialog opens, so the usernames are only loaded again
        ' when the domain really changed.
        Dim CurrentDomain As String = _Unlocker.Domain
        If EditWindow.ShowDialog = True Then
            _Unlocker.Domain = EditWindow.Domain
            _Unlocker.Username = EditWindow.Username
            _Unlocker.Password = EditWindow.Password
            ' The domain controller is read from Core again after the dialog closes, as is the
            ' ConfirmPasswords check just below.
            _Unlocker.DomainController = Core.DomainController
            UpdateDomainLabel()

            If Core.ConfirmPasswords = True Then
                ConfirmPassBox.Visibility = Windows.Visibility.Visible
                ConfirmPassLbl.Visibility = Windows.Visibility.Visible
            Else
                ConfirmPassBox.Visibility = Windows.Visibility.Collapsed
                ConfirmPassLbl.Visibility = Windows.Visibility.Collapsed
                ' The confirmation box is cleared when it is hidden. This way a stale value cannot
                ' come back if confirmation is turned on again later.
                ConfirmPassBox.Password = Nothing
            End If

            If Core.PreLoadUsernames = True Then
                'If the domain has changed, update the usernames list, otherwise leave the username list alone
                If _Unlocker.Domain <> CurrentDomain Then StartUsernamePreLoad()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each check below exits early with a message. Only when all of them pass is the form turned
    ''' into ResetOptions and handed to the worker thread.
    ''' </summary>
    Private Sub StartBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles StartBtn.Click
        'Check that a domain has been specified
        If String.IsNullOrWhiteSpace(_Unlocker.Domain) = True Then
            MessageBox.Show("No domain has been specified. Please specify a domain by going to Tools -> Domain Settings", "No Domain Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(Me.UsernameBox.Text) = True Then
            MessageBox.Show("Please enter the username of the user account you would like to reset", "No Username Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Dim ResetOptions As AccountUnlocker.ResetOptions
        Dim ResetThread As System.Threading.Thread

        'Make sure at least one option is set
        If ResetPasswordChk.IsChecked = False AndAlso UnlockChk.IsChecked = False AndAlso ExpirePwdChk.IsChecked = False AndAlso ChangeDisabledStateChk.IsChecked = False AndAlso ChangeExpiryDateChk.IsChecked = False Then
            MessageBox.Show("Please select at least one of the reset options", "No Reset Options Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        'Check if the new password box has been filled out
        If ResetPasswordChk.IsChecked = True AndAlso String.IsNullOrEmpty(Me.PassBox.Password) = True Then
            MessageBox.Show("Please specify a new password for the account", "No Password Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        'Check that either an expiration date has been selected and that the expire never radio is not set
        If ChangeExpiryDateChk.IsChecked = True AndAlso ExpireSpecificDateRadio.IsChecked = True AndAlso ExpireDateBox.SelectedDate Is Nothing Then
            MessageBox.Show("Please select the date that the account should expire, or choose to set the account to never expire", "Invalid Expiration Options Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        'If confirm passwords is turned on, then check if both passwords match
        If ResetPasswordChk.IsChecked = True AndAlso Core.ConfirmPasswords = True AndAlso PassBox.Password <> ConfirmPassBox.Password Then
            MessageBox.Show("The two passwords entered do not match. Please re-enter the passwords", "Password Confirmation Failed", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ResetOptions = New AccountUnlocker.ResetOptions

        'Set whether password needs to be reset
        If ResetPasswordChk.IsChecked = True Then ResetOptions.NewPassword = PassBox.Password

        'Set account options
        ResetOptions.Unlock = UnlockChk.IsChecked
        ResetOptions.MustChangePassword = ExpirePwdChk.IsChecked
        ResetOptions.ChangeExpirationDate = ChangeExpiryDateChk.IsChecked

        ' One day is added so the account expires at the start of the day after the chosen date
        ' and can still be used throughout the chosen day. For example, picking day D at local
        ' midnight gives D+1 at local midnight, which is then converted to UTC. NewExpirationDate
        ' stays unset when "never expire" is chosen.
        If ChangeExpiryDateChk.IsChecked = True AndAlso ExpireSpecificDateRadio.IsChecked = True Then ResetOptions.NewExpirationDate = ExpireDateBox.SelectedDate.Value.AddDays(1).ToUniversalTime

        ' Enabled is only set when the disabled-state box is ticked. Otherwise ResetOptions keeps
        ' its default for that field.
        If ChangeDisabledStateChk.IsChecked = True Then ResetOptions.Enabled = CBool(EnabledRadio.IsChecked)

        'Start perform actions thread
        ResetThread = New System.Threading.Thread(AddressOf PerformActions)
        ' The window is disabled before the thread starts, so a quick worker cannot re-enable it
        ' before it has been disabled.
        DisableWindow()
        ' The thread start method takes a single Object, so the username and options travel
        ' together as one Tuple and are unpacked in PerformActions.
        ResetThread.Start(New Tuple(Of String, AccountUnlocker.ResetOptions)(UsernameBox.Text, ResetOptions))
    End Sub

    Private Sub DisableWindow()
        Me.ProgBar.Visibility = Windows.Visibility.Visible
        Me.StatusLbl.Text = "Performing requested actions..."
        Me.MainGrid.IsEnabled = False
        Me.DomainEditLink.IsEnabled = False
    End Sub

    Private Sub EnableWindow()
        Me.ProgBar.Visibility = Windows.Visibility.Collapsed
        Me.StatusLbl.Text = "Ready"
        Me.MainGrid.IsEnabled = True
        Me.DomainEditLink.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. The Finally makes sure PerformActionsFinished always runs, so the
    ''' window is re-enabled whether the reset succeeded or threw.
    ''' </summary>
    Private Sub PerformActions(ByVal Args As Object)
        Dim ErrorMessage As String = String.Empty

        Try
            'Unlock a user's account
            Dim ConvertedArgs As Tuple(Of String, AccountUnlocker.ResetOptions) = CType(Args, Tuple(Of String, AccountUnlocker.ResetOptions))
            _Unlocker.ResetAccount(ConvertedArgs.Item1, ConvertedArgs.Item2)
        Catch ex As Exception
            ErrorMessage = ex.Message
        Finally
            PerformActionsFinished(ErrorMessage)
        End Try
    End Sub

    Private Sub PerformActionsFinished(ByVal ErrorMessage As String)
        If Me.Dispatcher.CheckAccess = False Then
            Me.Dispatcher.Invoke(New Action(Of String)(AddressOf PerformActionsFinished), ErrorMessage)
            Exit Sub
        End If

        If Me.IsLoaded = False Then Exit Sub

        'Re-enable the window
        EnableWindow()

        ' An empty message means no exception was caught, and that is the only thing treated as
        ' success.
        If String.IsNullOrEmpty(ErrorMessage) = False Then
            MessageBox.Show("Error encountered: " & ErrorMessage, "Error Encountered", MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            MessageBox.Show("Account reset successfully", "Operation Completed Successfully", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Sub DomainMenuItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ShowDomainEditWindow()
    End Sub

    Private Sub ExpireSpecificDateRadio_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExpireSpecificDateRadio.Checked
        ' The Checked event can fire while the XAML is still being built, before the window has
        ' loaded. This guard skips those early calls.
        If Me.IsLoaded = False Then Exit Sub
        ExpireDateBox.IsEnabled = True
    End Sub

    Private Sub NeverExpireRadio_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles NeverExpireRadio.Checked
        If Me.IsLoaded = False Then Exit Sub
        ExpireDateBox.IsEnabled = False
    End Sub

    Private Sub CancelDomainLoadLink_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The background lookup keeps running after this. Its result still reaches
        ' InitialDomainNameLoadFinished, which only uses this flag to decide whether to report an
        ' error.
        _LoadUserDomainCancelled = True
        Me.CancelDomainLoadLinkText.Visibility = Windows.Visibility.Collapsed
        Me.DomainEditLinkText.Visibility = Windows.Visibility.Visible
        Me.DomainLbl.Text = "No domain specified"
        _Unlocker.Domain = String.Empty
    End Sub

    Private Sub AboutMenuItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim FrmAbout As New AboutWindow
        FrmAbout.Show()
    End Sub

    Private Sub BrowseBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BrowseBtn.Click
        Try
            Dim OpenDialog As New Cjwdev.ActiveDirectory.Dialogs.SelectAdObjectDialog
            ' The browser is locked to the current domain and uses the same credentials as the
            ' reset, so a chosen account belongs to the domain the reset will target.
            OpenDialog.AllowDomainChange = False
            OpenDialog.DefaultDomain = _Unlocker.Domain
            ' The dialog allows only one account to be selected, so element 0 is the account that
            ' was chosen.
            OpenDialog.SelectSingleAccount = True
            OpenDialog.DefaultObjectTypeSelection = Cjwdev.ActiveDirectory.DomainInfo.AdObjectType.User
            OpenDialog.AllowedTypes = New List(Of Cjwdev.ActiveDirectory.DomainInfo.AdObjectType) From {Cjwdev.ActiveDirectory.DomainInfo.AdObjectType.User}
            OpenDialog.Username = _Unlocker.Username
            OpenDialog.Password = _Unlocker.Password

            If OpenDialog.ShowDialog() = True Then
                Me.UsernameBox.Text = OpenDialog.SelectedAccounts(0).PrincipalName
            End If
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
