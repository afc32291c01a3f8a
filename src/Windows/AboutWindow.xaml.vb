''' <summary>
''' Interaction logic for AboutWindow.xaml
''' </summary>
Public Class AboutWindow

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        VersionLbl.Text = "Version " & GetType(AboutWindow).Assembly.GetName().Version.ToString()
    End Sub

End Class
