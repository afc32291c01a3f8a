' Stands in for the maker's Cjwdev.ActiveDirectory library, written from this program's calls to it.
Imports System.DirectoryServices
Imports System.Windows
Imports System.Windows.Controls

Namespace Dialogs

    ''' <summary>
    ''' A window with a list, OK and Cancel. OK closes it only when an item is chosen. Derived
    ''' dialogs put their own controls in TopPanel.
    ''' </summary>
    Public MustInherit Class ListDialog
        Inherits Window

        Protected ReadOnly Items As New ListBox
        Protected ReadOnly TopPanel As New StackPanel

        Protected Sub New(ByVal Caption As String)
            Title = Caption
            Width = 420
            Height = 420
            WindowStartupLocation = WindowStartupLocation.CenterScreen

            Dim OKBtn As New Button With {.Content = "OK", .Width = 75, .IsDefault = True, .Margin = New Thickness(0, 0, 6, 0)}
            Dim CancelBtn As New Button With {.Content = "Cancel", .Width = 75}
            AddHandler OKBtn.Click, Sub() If Items.SelectedItem IsNot Nothing Then DialogResult = True
            AddHandler CancelBtn.Click, Sub() DialogResult = False

            Dim Buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
            Buttons.Children.Add(OKBtn)
            Buttons.Children.Add(CancelBtn)

            Dim Layout As New DockPanel With {.Margin = New Thickness(8)}
            DockPanel.SetDock(TopPanel, Dock.Top)
            DockPanel.SetDock(Buttons, Dock.Bottom)
            Layout.Children.Add(TopPanel)
            Layout.Children.Add(Buttons)
            Layout.Children.Add(Items)
            Content = Layout
        End Sub

        ''' <summary>
        ''' Returns PropertyName of each object under LdapUrl that matches Filter, sorted. Binds as
        ''' Username when it is set, otherwise as the current user.
        ''' </summary>
        Protected Shared Function Search(ByVal LdapUrl As String, ByVal Username As String, ByVal Password As String, ByVal Filter As String, ByVal PropertyName As String) As List(Of String)
            Dim Found As New List(Of String)
            Using Root As New DirectoryEntry(LdapUrl)
                If Not String.IsNullOrEmpty(Username) Then
                    Root.Username = Username
                    Root.Password = Password
                End If
                Root.AuthenticationType = AuthenticationTypes.Secure

                Using Searcher As New DirectorySearcher(Root, Filter, New String() {PropertyName})
                    Searcher.PageSize = 1000
                    Using Results As SearchResultCollection = Searcher.FindAll()
                        For Each Result As SearchResult In Results
                            If Result.Properties.Contains(PropertyName) Then Found.Add(CStr(Result.Properties(PropertyName)(0)))
                        Next
                    End Using
                End Using
            End Using
            Found.Sort()
            Return Found
        End Function
    End Class

    ''' <summary>
    ''' Lists the domains of the current forest, and this computer when IncludeLocalComputer is set.
    ''' </summary>
    Public Class SelectDomainDialog
        Inherits ListDialog

        Public Property IncludeLocalComputer As Boolean

        Public ReadOnly Property SelectedDomainName As String
            Get
                Return CStr(Items.SelectedItem)
            End Get
        End Property

        Public Sub New()
            MyBase.New("Select a domain")
        End Sub

        ''' <summary>
        ''' The list is filled before the window opens, so a directory error reaches the caller.
        ''' </summary>
        Public Shadows Function ShowDialog() As Boolean?
            Dim Names As New List(Of String)
            Using CurrentForest As System.DirectoryServices.ActiveDirectory.Forest = System.DirectoryServices.ActiveDirectory.Forest.GetCurrentForest()
                For Each ForestDomain As System.DirectoryServices.ActiveDirectory.Domain In CurrentForest.Domains
                    Names.Add(ForestDomain.Name)
                Next
            End Using
            If IncludeLocalComputer Then Names.Add(Environment.MachineName)
            Items.ItemsSource = Names
            Return MyBase.ShowDialog()
        End Function
    End Class

    ''' <summary>
    ''' Lists the distinguished names of the OUs and containers in DomainName.
    ''' </summary>
    Public Class SelectContainerDialog
        Inherits ListDialog

        Public Property DomainName As String
        Public Property Username As String
        Public Property Password As String

        Public ReadOnly Property SelectedContainer As String
            Get
                Return CStr(Items.SelectedItem)
            End Get
        End Property

        Public Sub New()
            MyBase.New("Select a container")
        End Sub

        Public Shadows Function ShowDialog() As Boolean?
            Items.ItemsSource = Search("LDAP://" & DomainName, Username, Password, "(|(objectClass=organizationalUnit)(objectClass=container))", "distinguishedName")
            Return MyBase.ShowDialog()
        End Function
    End Class

    ''' <summary>
    ''' An account chosen in SelectAdObjectDialog; PrincipalName is its sAMAccountName.
    ''' </summary>
    Public Class AdAccount
        Public Property PrincipalName As String
    End Class

    ''' <summary>
    ''' Searches a domain for accounts of one of AllowedTypes whose name starts with the typed text.
    ''' </summary>
    Public Class SelectAdObjectDialog
        Inherits ListDialog

        Private ReadOnly DomainBox As New TextBox
        Private ReadOnly TypeBox As New ComboBox
        Private ReadOnly NameBox As New TextBox

        Public Property AllowDomainChange As Boolean = True
        Public Property DefaultDomain As String
        Public Property SelectSingleAccount As Boolean
        Public Property DefaultObjectTypeSelection As DomainInfo.AdObjectType
        Public Property AllowedTypes As List(Of DomainInfo.AdObjectType)
        Public Property Username As String
        Public Property Password As String
        Public ReadOnly Property SelectedAccounts As New List(Of AdAccount)

        Public Sub New()
            MyBase.New("Select an account")
            Dim SearchBtn As New Button With {.Content = "Search", .Width = 75, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 4, 0, 8)}
            AddHandler SearchBtn.Click, AddressOf SearchBtn_Click
            TopPanel.Children.Add(New TextBlock With {.Text = "Domain:"})
            TopPanel.Children.Add(DomainBox)
            TopPanel.Children.Add(New TextBlock With {.Text = "Object type:"})
            TopPanel.Children.Add(TypeBox)
            TopPanel.Children.Add(New TextBlock With {.Text = "Name starts with:"})
            TopPanel.Children.Add(NameBox)
            TopPanel.Children.Add(SearchBtn)
        End Sub

        Public Shadows Function ShowDialog() As Boolean?
            DomainBox.Text = DefaultDomain
            DomainBox.IsEnabled = AllowDomainChange
            TypeBox.ItemsSource = AllowedTypes
            TypeBox.SelectedItem = DefaultObjectTypeSelection
            Items.SelectionMode = If(SelectSingleAccount, SelectionMode.Single, SelectionMode.Extended)

            Dim Result As Boolean? = MyBase.ShowDialog()
            If Result = True Then
                For Each Name As String In Items.SelectedItems
                    SelectedAccounts.Add(New AdAccount With {.PrincipalName = Name})
                Next
            End If
            Return Result
        End Function

        ''' <summary>
        ''' The typed text is escaped so that it can only match names, never change the filter.
        ''' </summary>
        Private Sub SearchBtn_Click(sender As Object, e As RoutedEventArgs)
            Dim NameStart As String = NameBox.Text.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29")
            Dim Filter As String = "(&" & Paths.GetLdapFilterFromObjectType(CType(TypeBox.SelectedItem, DomainInfo.AdObjectType)) & "(sAMAccountName=" & NameStart & "*))"
            Items.ItemsSource = Search("LDAP://" & DomainBox.Text, Username, Password, Filter, "sAMAccountName")
        End Sub
    End Class

End Namespace
