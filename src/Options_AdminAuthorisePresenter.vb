''' <summary>
''' Presenter for an admin authorisation prompt: it loads all users into a local unit of work, calls
''' Delete on each user lacking the given permission (looping backwards so indexes stay valid if
''' entries drop out), hands the list to the view, and Authenticate compares the stored password of
''' the user with the given ID against the input encrypted by MPLicense.Config.Encrypt.
''' </summary>
Public Class Options_AdminAuthorisePresenter

    Private _view As IOptions_AdminAuthorise
    Private _usrlist As DevExpress.Xpo.XPCollection(Of Data.Users)


    Public Sub New(ByVal view As IOptions_AdminAuthorise, ByVal PermissionToCheck As Integer)
        _view = view
        Init(PermissionToCheck)
    End Sub

    Private Sub Init(ByVal PermissionToCheck As Integer)
        Dim uow As New DevExpress.Xpo.UnitOfWork
        _usrlist = New DevExpress.Xpo.XPCollection(Of Data.Users)(uow)

        For i As Integer = _usrlist.Count - 1 To 0 Step -1
            If Data.PermissionsManager.UserHasPermission(_usrlist(i), PermissionToCheck) = False Then
                _usrlist(i).Delete()
            End If
        Next

        _view.UserList = _usrlist
    End Sub

    Public Function Authenticate(ByVal userID As Integer, ByVal password As String) As Boolean
        Return _usrlist.Lookup(userID).UserPassword = MPLicense.Config.Encrypt(password, True)
    End Function

End Class
