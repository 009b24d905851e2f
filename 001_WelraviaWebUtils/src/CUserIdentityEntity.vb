''' <summary>
''' Holds a fixed identity built from a user ID alone, which is set once by the Integer constructor
''' and otherwise stays 0; the username is a constant literal and IsInRole returns False for every
''' role.
''' </summary>
Public Class CUserIdentityEntity
    Implements IUserIdentityEntity
    Private _AuthUserID As Integer = 0

    Public ReadOnly Property AuthUserID As Integer Implements IUserIdentityEntity.AuthUserID
        Get
            Return _AuthUserID
        End Get
    End Property
    Public ReadOnly Property AuthUsername As String Implements IUserIdentityEntity.AuthUsername
        Get
            Return ""
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal userID As Integer)
        _AuthUserID = userID

    End Sub

    Public Function IsInRole(role As String) As Boolean Implements IUserIdentityEntity.IsInRole

        Return False

    End Function

End Class
