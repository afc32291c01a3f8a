' Stands in for the maker's Cjwdev.ActiveDirectory library, written from this program's calls to it.

''' <summary>
''' Facts about the directory that this computer belongs to.
''' </summary>
Public Class DomainInfo

    Public Enum AdObjectType
        User
    End Enum

    ''' <summary>
    ''' The DNS name of the signed-in user's domain. Throws when there is none.
    ''' </summary>
    Public Shared Function GetLocalDomainName() As String
        Using CurrentDomain As System.DirectoryServices.ActiveDirectory.Domain = System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain()
            Return CurrentDomain.Name
        End Using
    End Function

End Class

Public Class Paths

    Public Shared Function GetLdapFilterFromObjectType(ByVal ObjectType As DomainInfo.AdObjectType) As String
        Select Case ObjectType
            Case DomainInfo.AdObjectType.User
                Return "(&(objectCategory=person)(objectClass=user))"
            Case Else
                Throw New ArgumentException("Unknown object type: " & ObjectType.ToString())
        End Select
    End Function

End Class
