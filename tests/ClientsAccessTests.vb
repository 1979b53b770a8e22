Imports vellaLix.Data

Public Class ClientsAccessTests
    Inherits DatabaseTest

    ''' <summary>
    ''' The last name is the ID as text. Passing False for enabled gives a disabled user, and the
    ''' access tests expect such a user to be left out of both user lists.
    ''' </summary>
    Private Shared Function NewUser(uow As UnitOfWork, id As Integer, role As Role, Optional enabled As Boolean = True) As Users
        Dim user As New Users(uow) With {.UserID = id, .UserFirstName = "U", .UserLastName = CStr(id), .UserEnabled = enabled}
        uow.CommitChanges()
        ' RoleID is assigned after the commit, so it reaches the database only with the caller's
        ' next CommitChanges.
        user.RoleID = role.RoleID
        Return user
    End Function

    Private Shared Function NewRole(uow As UnitOfWork, ParamArray ids As Integer()) As Role
        Dim role As New Role(uow)
        For Each id In ids
            ' Reuses a stored Permission with this ID or creates one, and commits on each pass.
            ' With no IDs the role has no permissions and is saved only by the caller's later
            ' commit.
            Dim rp As New RolePermissions(uow) With {.Role = role, .Permissions = If(uow.GetObjectByKey(Of Permission)(id), New Permission(uow) With {.PermissionID = id}), .Permitted = True}
            uow.CommitChanges()
        Next
        Return role
    End Function

    Private Shared Function Access(uow As UnitOfWork, user As Integer, client As Guid) As ClientAccess
        ' Returns Nothing when the user has no row for the client. SingleOrDefault throws on two
        ' or more rows, so each lookup also proves that no duplicate row was written.
        Return New XPCollection(Of ClientAccess)(uow, CriteriaOperator.Parse("User.UserID = ? AND Client.ClientGUID = ?", user, client)).SingleOrDefault()
    End Function

    <Fact>
    Public Sub NewClientGetsAccessFromEachUsersRoleAndItsPractitioner()
        Dim uow = NewUow()
        Dim clinician = NewUser(uow, 5, NewRole(uow, 4000, 4001, 4002, 4020))
        Dim reception = NewUser(uow, 6, NewRole(uow))
        Dim gone = NewUser(uow, 7, NewRole(uow, 4000), False)
        Dim client As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        Dim old As New ClientAccess(uow) With {.Client = client, .User = gone, .Demographics = 1}
        uow.CommitChanges()
        MPLicense.Config.SetRegistryValue("UserID", "5")
        Dim view = Substitute.For(Of IClientAccess)()
        view.ClientGUID.Returns(client.ClientGUID)
        view.ActiveUserList.Returns(New XPCollection(Of Users)(uow, CriteriaOperator.Parse("UserEnabled = 1")))
        view.DisabledUserList.Returns(New XPCollection(Of Users)(uow, CriteriaOperator.Parse("UserEnabled = 0")))
        ' Only user 5 is a practitioner here, which is why its saved row has PrimaryPractitioner
        ' set.
        view.PractitionerList.Returns(New XPCollection(Of Users)(uow, CriteriaOperator.Parse("UserID = 5")))

        Dim presenter As New ClientAccessPresenter(view, True)
        ' User 5's role grants permissions and user 6's role grants none. Disabled user 7 is in
        ' neither list.
        Assert.Equal({5}, view.PermittedUsers.Select(Function(a) a.User.UserID).ToArray())
        Assert.Equal({6}, view.NotPermittedUsers.Select(Function(a) a.User.UserID).ToArray())
        ' This row is edited before saving, so the stored Documents level of 3 comes from this
        ' change.
        presenter.Permitted(0).Documents = 3
        presenter.SaveChanges()

        Dim check = NewUow()
        Dim granted = Access(check, 5, client.ClientGUID)
        Assert.Equal({2, 1, 2, 3}, {granted.Demographics, granted.History, granted.Consultations, granted.Documents})
        Assert.True(granted.PrimaryPractitioner)
        ' User 6 still gets a row, with all four levels at 0. User 7's older row is removed.
        Assert.Equal({0, 0, 0, 0}, {Access(check, 6, client.ClientGUID).Demographics, Access(check, 6, client.ClientGUID).History,
                                    Access(check, 6, client.ClientGUID).Consultations, Access(check, 6, client.ClientGUID).Documents})
        Assert.Null(Access(check, 7, client.ClientGUID))
    End Sub

    <Fact>
    Public Sub UsersAreAddedWithRolesAndResetToTheRoleDefaults()
        Dim uow = NewUow()
        Dim role = NewRole(uow, 4000, 4003, 4021)
        Dim existing = NewUser(uow, 3, role)
        Dim ann As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        Dim bob As New Client(uow) With {.FirstName = "Bob", .ClientEntryTypeID = 1}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IUsers)()
        Dim presenter As New UsersPresenter(view)
        presenter.Init()

        ' GetNextUserID yields 4 here, one past the existing user 3, which is why later steps
        ' address user 4. RoleList holds the single role made above.
        Dim added As New Users(presenter.Model.Session) With {.UserID = presenter.GetNextUserID(), .UserFirstName = "Joy", .UserEnabled = True,
                                                             .RoleID = view.RoleList.Single().RoleID}
        presenter.Model.Add(added)
        presenter.Save(False)
        presenter.SelectUser(4)
        ' This is a hand-set row for Bob, marked ManualUpdate. It is expected to survive the reset
        ' unchanged, with Demographics 0 and Documents 1.
        Dim manual As New ClientAccess(uow) With {.Client = bob, .User = uow.GetObjectByKey(Of Users)(4), .ManualUpdate = True, .Documents = 1}
        uow.CommitChanges()
        ' Resets user 4's rows to the role defaults. The report has a header line and a line for
        ' user 4, with each level written by name; for example, Consultations 4 appears as
        ' ViewEditAll.
        Dim report = presenter.ResetPermissions(True)

        Assert.Equal("Joy", view.User.UserFirstName)
        Assert.Equal(role.RoleID, NewUow().GetObjectByKey(Of Users)(4).RoleID)
        Assert.Equal("User ID - User Name - Demographics - History - Consultations - Documents" & vbNewLine &
                     "4 - Joy - View - Edit - ViewEditAll - ViewListOpenEditAll" & vbNewLine, report)
        Dim check = NewUow()
        Dim reset = Access(check, 4, ann.ClientGUID)
        Assert.Equal({1, 2, 4, 3}, {reset.Demographics, reset.History, reset.Consultations, reset.Documents})
        Assert.Equal({0, 1}, {Access(check, 4, bob.ClientGUID).Demographics, Access(check, 4, bob.ClientGUID).Documents})
        ' Resetting user 4 creates no rows for user 3, although user 3 has the same role.
        Assert.Null(Access(check, 3, ann.ClientGUID))
    End Sub

    <Fact>
    Public Sub ProviderRefusedOnlineIsNotSavedLocally()
        Dim uow = NewUow()
        Dim user = NewUser(uow, 3, NewRole(uow))
        Dim group As New MedicareAuthGroup(uow) With {.AuthGroupName = "Clinic", .MinorId = 99}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IUsers)()
        Dim presenter As New UsersPresenter(view)
        presenter.Init()
        Dim provider As New ProviderDetails(presenter.Model.Session) With {.ProviderNumber = "123", .MedicareAuthGroup = presenter.Model.Session.GetObjectByKey(Of MedicareAuthGroup)(group.MedicareAuthGroupGUID)}
        presenter.Model.Lookup(3).ProviderDetails.Add(provider)
        ' With this shared flag set, Save(True) is expected to throw for the new provider. The
        ' flag is cleared in Finally so the setting does not leak into later tests.
        MPClaiming.Main.MedicareCertificateFound = True
        Try
            Assert.Throws(Of OnlineClaimingProviderException)(Sub() presenter.Save(True))
        Finally
            MPClaiming.Main.MedicareCertificateFound = False
        End Try
        ' The refused provider must not reach the database.
        Assert.Empty(New XPCollection(Of ProviderDetails)(NewUow()))
    End Sub

End Class
