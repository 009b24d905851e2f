''' <summary>
''' Contract exposing a user's ID and name, and checking role membership.
''' </summary>
Public Interface IUserIdentityEntity
    ReadOnly Property AuthUserID As Integer
    ReadOnly Property AuthUsername As String

    Function IsInRole(ByVal role As String) As Boolean

End Interface
