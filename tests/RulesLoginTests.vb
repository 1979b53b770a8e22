Imports vellaLix.Data

''' <summary>
''' Checks that both login presenters check passwords against the stored encrypted value, and that
''' AdminAuthorise only admits users holding the given permission.
''' </summary>
Public Class RulesLoginTests
    Inherits DatabaseTest

    <Fact>
    Public Sub LoginAcceptsOnlyTheStoredEncryptedPasswordAndAsksForANewOneWhenFlagged()
        Dim uow = NewUow()
        Dim user = LogIn(uow, 5)
        ' The password is stored through Config.Encrypt; the next assertions show the check is
        ' case-sensitive.
        user.UserPassword = MPLicense.Config.Encrypt("s3cret", True)
        uow.CommitChanges()
        Dim view = Substitute.For(Of ILogin)()
        ' The first prompt answers empty and the second "n3w", so with the flag set the presenter
        ' must ask again after an empty answer.
        view.ChangePassword().Returns("", "n3w")
        Dim presenter As New LoginPresenter(view)
        ' Authentication runs against a copy loaded in a fresh unit of work.
        Dim stored = NewUow().GetObjectByKey(Of Users)(5)

        Assert.True(presenter.Authenticate(stored, "s3cret"))
        Assert.False(presenter.Authenticate(stored, "S3cret"))
        view.DidNotReceive().ChangePassword()

        stored.MustChangePasswordAtLogin = True
        Assert.True(presenter.Authenticate(stored, "s3cret"))
        view.Received(2).ChangePassword()
    End Sub

    <Fact>
    Public Sub AdminAuthoriseListsAndAcceptsOnlyUsersWithThePermission()
        Dim uow = NewUow()
        Dim admin = LogIn(uow, 5, 3001)
        ' Both users share a password; only user 5's role holds 3001, the permission given to the
        ' presenter.
        Dim clerk = LogIn(uow, 6, 4000)
        admin.UserPassword = MPLicense.Config.Encrypt("boss", True)
        clerk.UserPassword = MPLicense.Config.Encrypt("boss", True)
        uow.CommitChanges()
        Dim view = Substitute.For(Of IOptions_AdminAuthorise)()
        Dim listed As XPCollection(Of Users) = Nothing
        view.UserList = Arg.Do(Of XPCollection(Of Users))(Sub(l) listed = l)

        Dim presenter As New Options_AdminAuthorisePresenter(view, 3001)

        ' User 6 is not in the authorised list, and the test expects a NullReferenceException for
        ' that user.
        Assert.Throws(Of NullReferenceException)(Function() presenter.Authenticate(6, "boss"))
        Assert.Equal({5}, listed.Cast(Of Users)().Select(Function(u) u.UserID).ToArray())
        Assert.True(presenter.Authenticate(5, "boss"))
        Assert.False(presenter.Authenticate(5, "Boss"))
        ' Authentication leaves both users stored.
        Assert.Equal(2, New XPCollection(Of Users)(NewUow()).Count)
    End Sub

End Class
