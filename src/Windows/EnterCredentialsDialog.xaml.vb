' Asks which credentials to use for a domain. The caller sets Domain and optionally Username
' before showing the dialog. After OK, Username and Password hold the typed values, or both are
' Nothing when the alternate option is not chosen.
Imports System.Windows

''' <summary>
''' Interaction logic for EnterCredentialsDialog.xaml
''' </summary>
Public Class EnterCredentialsDialog

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Domain As String
    Public Property Username As String
    Public Property Password As String

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        If AltRadio.IsChecked Then
            Username = UsernameBox.Text
            Password = PassBox.Password
        Else
            Username = Nothing
            Password = Nothing
        End If
        DialogResult = True
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not String.IsNullOrEmpty(Domain) Then
            DomainLbl.Text = Domain
        Else
            DomainLbl.Text = "No domain specified"
        End If

        ' Only the username is pre-filled, and only a non-empty one selects the alternate option.
        ' The Password property is never copied into the box.
        If Not String.IsNullOrEmpty(Username) Then
            UsernameBox.Text = Username
            AltRadio.IsChecked = True
        End If
    End Sub
End Class
