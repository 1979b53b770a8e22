' Checks a user ID and password, returning a Boolean, and takes the user list write-only.
Imports DevExpress.Xpo

Public Interface IOptions_AdminAuthorise

    Function AuthenticateMe(ByVal UserID As Integer, ByVal Password As String) As Boolean
    WriteOnly Property UserList() As XPCollection(Of Data.Users)

End Interface
