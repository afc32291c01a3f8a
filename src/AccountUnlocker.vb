Imports System.DirectoryServices.AccountManagement
''' <summary>
''' Applies ResetOptions to one domain account. Domain or DomainController gives the target, and
''' Username and Password are optional alternate credentials.
''' </summary>
Friend Class AccountUnlocker

    Public Property Domain As String = String.Empty
    Public Property Username As String = String.Empty
    Public Property Password As String = String.Empty
    Public Property DomainController As String = String.Empty

    Public Sub ResetAccount(ByVal AccountUsername As String, ByVal Settings As ResetOptions)

        Dim PrinContext As PrincipalContext = Nothing

        'Select DC for reset, use main domain by default, or if a DC has been set in the settings use that
        Dim ContextTarget As String = Domain
        ' A configured domain controller takes precedence over the domain name.
        If Not String.IsNullOrWhiteSpace(DomainController) Then
            ContextTarget = DomainController
        End If

        Try

            ' With no Username, the connection runs as the current Windows user and Password is
            ' ignored.
            If String.IsNullOrWhiteSpace(Username) Then
                PrinContext = New PrincipalContext(ContextType.Domain, ContextTarget)
            Else
                PrinContext = New PrincipalContext(ContextType.Domain, ContextTarget, Username, Password)
            End If

            'Locate the user in the domain or error if not found
            Using User As UserPrincipal = UserPrincipal.FindByIdentity(PrinContext, AccountUsername)
                If User Is Nothing Then

                    Throw New ApplicationException("User " & AccountUsername & " was not found in the domain")

                Else

                    'Unblock, if the user is currently locked out
                    Try
                        ' Only a locked account is unlocked. Each step below throws on failure, so
                        ' earlier changes stay applied when a later step fails.
                        If Settings.Unlock = True AndAlso User.IsAccountLockedOut() = True Then
                            User.UnlockAccount()
                        End If
                    Catch ex As Exception
                        Dim ErrMsg As String = "Error unlocking account: " & ex.Message
                        If ex.InnerException IsNot Nothing Then
                            ErrMsg = ErrMsg & " - " & ex.InnerException.Message
                        End If
                        Throw New ApplicationException(ErrMsg)
                    End Try

                    'Set new password, if we don't have one we do not reset the password
                    Try
                        ' An empty or whitespace-only password leaves the current password
                        ' unchanged.
                        If String.IsNullOrWhiteSpace(Settings.NewPassword) = False Then
                            User.SetPassword(Settings.NewPassword)
                        End If
                    Catch ex As Exception
                        Dim ErrMsg As String = "Error resetting password: " & ex.Message
                        If ex.InnerException IsNot Nothing Then
                            ErrMsg = ErrMsg & " - " & ex.InnerException.Message
                        End If
                        Throw New ApplicationException(ErrMsg)
                    End Try

                    'Set the password to be changed at next logon, if we want
                    'Has to be executed separately to setting the password.
                    Try
                        If Settings.MustChangePassword = True Then
                            User.ExpirePasswordNow()
                        End If
                    Catch ex As Exception
                        Dim ErrMsg As String = "Error setting password to be changed at next logon: " & ex.Message
                        If ex.InnerException IsNot Nothing Then
                            ErrMsg = ErrMsg & " - " & ex.InnerException.Message
                        End If
                        Throw New ApplicationException(ErrMsg)
                    End Try

                    'Reset the account enabled status
                    Try
                        If Settings.Enabled.HasValue = True Then
                            ' Enabled of Nothing leaves the account's enabled state as it is.
                            User.Enabled = Settings.Enabled
                            User.Save()
                        End If
                    Catch ex As Exception
                        Dim ErrMsg As String = "Error setting disabled state: " & ex.Message
                        If ex.InnerException IsNot Nothing Then
                            ErrMsg = ErrMsg & " - " & ex.InnerException.Message
                        End If
                        Throw New ApplicationException(ErrMsg)
                    End Try

                    'Finally check to see if we want to set account to expire
                    'Sure, this is a different thing but we might as well do it here
                    Try
                        If Settings.ChangeExpirationDate = True Then
                            'Set a new expiration date
                            User.AccountExpirationDate = Settings.NewExpirationDate
                            User.Save()
                        End If
                    Catch ex As Exception
                        Dim ErrMsg As String = "Error setting new expiration date: " & ex.Message
                        If ex.InnerException IsNot Nothing Then
                            ErrMsg = ErrMsg & " - " & ex.InnerException.Message
                        End If
                        Throw New ApplicationException(ErrMsg)
                    End Try

                End If
            End Using

        Finally
            ' Disposed in Finally so the connection is released even when a step throws.
            If PrinContext IsNot Nothing Then PrinContext.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Returns the sAMAccountName of each enabled user. Returns an empty list when Domain is empty.
    ''' </summary>
    Public Function FindUsers(ByVal Ou As String) As List(Of String)

        Dim Users As New List(Of String)

        If String.IsNullOrEmpty(Domain) Then
            Return Users
        End If

        'Build LDAP URL
        Dim LdapUrl As String = String.Empty

        If String.IsNullOrEmpty(DomainController) Then
            LdapUrl = "LDAP://" & Domain
        Else
            'Use the manually set DC if there is one
            LdapUrl = "LDAP://" & DomainController
        End If

        If String.IsNullOrEmpty(Ou) = False Then
            LdapUrl = LdapUrl & "/" & Ou
        End If

        Using DirObj As New System.DirectoryServices.DirectoryEntry(LdapUrl)

            'Set alternate credentials, if they exist
            If String.IsNullOrEmpty(Username) = False Then
                DirObj.Username = Username
                DirObj.Password = Password
            End If

            DirObj.AuthenticationType = DirectoryServices.AuthenticationTypes.Secure

            'Create searcher
            Using Searcher As New DirectoryServices.DirectorySearcher(DirObj)

                'Searchers return a maximum of 1000 results by default, we use paging to get more than that
                Searcher.PageSize = 1000
                Searcher.PropertiesToLoad.Add("sAMAccountName")
                ' The bitwise-AND matching rule tests the ACCOUNTDISABLE bit (2). Negating it
                ' excludes disabled accounts.
                Searcher.Filter = "(&(!userAccountControl:1.2.840.113556.1.4.803:=2)" & Cjwdev.ActiveDirectory.Paths.GetLdapFilterFromObjectType(Cjwdev.ActiveDirectory.DomainInfo.AdObjectType.User) & ")"

                'don't cache results
                Searcher.CacheResults = False

                'Loop through all user objects and add to list
                Using Results As DirectoryServices.SearchResultCollection = Searcher.FindAll
                    For Each Usr As DirectoryServices.SearchResult In Results

                        ' Entries whose name cannot be read are skipped without error.
                        Try
                            If Usr.Properties.Contains("sAMAccountName") Then
                                Users.Add(CStr(Usr.Properties("sAMAccountName")(0)))
                            End If
                        Catch ex As Exception
                        End Try

                    Next
                End Using

            End Using
        End Using

        Return Users

    End Function

#Region "Dependency Classes"

    ''' <summary>
    ''' NewExpirationDate is only used when ChangeExpirationDate is True.
    ''' </summary>
    Friend Class ResetOptions
        Public Property Unlock As Boolean
        Public Property NewPassword As String
        Public Property MustChangePassword As Boolean
        Public Property Enabled As Boolean?
        Public Property ChangeExpirationDate As Boolean
        Public Property NewExpirationDate As Date?
    End Class

#End Region

End Class
