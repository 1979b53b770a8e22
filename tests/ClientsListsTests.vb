Imports vellaLix.Data

Public Class ClientsListsTests
    Inherits DatabaseTest

    ''' <summary>User 5 logged in (role without permissions) and clients Bob, Ann and deceased Cy, each with a row of user 5.</summary>
    Private Shared Function Arrange(uow As UnitOfWork) As Client()
        Dim user = LogIn(uow, 5)
        Dim clients = {New Client(uow) With {.FirstName = "Bob", .ClientEntryTypeID = 1},
                       New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1},
                       New Client(uow) With {.FirstName = "Cy", .ClientEntryTypeID = 1, .Deceased = True}}
        For Each c In clients
            ' Bob's row is the only one not marked ManualUpdate; Ann's and Cy's rows are hand-set.
            Dim access As New ClientAccess(uow) With {.Client = c, .User = user, .Demographics = 1, .ManualUpdate = c.FirstName <> "Bob"}
        Next
        uow.CommitChanges()
        Return clients
    End Function

    <Fact>
    Public Sub OneUsersClientAccessIsListedByClientAndEdited()
        Arrange(NewUow())
        Dim view = Substitute.For(Of IClientAccessReport)()
        Dim presenter As New ClientAccessReportPresenter(view)
        presenter.GetUserClientAccess(5)
        ' Clients are listed by first name. Cy is left out although user 5 has a row, and Cy is
        ' the deceased client.
        Assert.Equal({"Ann", "Bob"}, view.ClientAccessList.Select(Function(a) a.Client.FirstName).ToArray())
        ' Index 0 is Ann, given the order checked above.
        view.ClientAccessList(0).Documents = 3
        presenter.ApplyChanges()

        Assert.Equal(3, New XPCollection(Of ClientAccess)(NewUow(), CriteriaOperator.Parse("Client.FirstName = 'Ann'")).Single().Documents)
    End Sub

    <Fact>
    Public Sub HandSetClientAccessIsListedForReview()
        Arrange(NewUow())
        Dim view = Substitute.For(Of IClientAccessReport)()
        Dim users As ICollection(Of Users) = Nothing
        ' Arg.Do captures the users list the presenter assigns, for the check below.
        view.UsersList = Arg.Do(Of ICollection(Of Users))(Sub(l) users = l)
        Dim presenter As New ClientAccessManualUpdateReportPresenter(view)
        presenter.GetUserManualUpdateClientAccess()

        ' Only user 5 has hand-set rows.
        Assert.Equal({5}, users.Select(Function(u) u.UserID).ToArray())
        ' Cy's row is hand-set too, but Cy is deceased and not listed, so only Ann remains. Bob's
        ' row is not hand-set.
        Assert.Equal({"Ann"}, view.ClientAccessList.Select(Function(a) a.Client.FirstName).ToArray())
    End Sub

    <Fact>
    Public Sub RoleClientPermissionsAreEditedAndKept()
        Dim uow = NewUow()
        ' User 5 is logged in with a role granting permissions 4000, 4021 and 4023.
        LogIn(uow, 5, 4000, 4021, 4023)
        Dim view = Substitute.For(Of IClientPermissionManagement)()
        view.RoleID.Returns(uow.GetObjectByKey(Of Users)(5).RoleID)
        Dim presenter As New ClientPermissionManagementPresenter(view)

        ' 4023 is granted to the role but not offered here, so only 4000 and 4021 are listed.
        Assert.Equal({4000, 4021}, view.RolePermissions.Select(Function(p) p.Permissions.PermissionID).OrderBy(Function(i) i).ToArray())
        Assert.False(presenter.HasChanges())
        view.RolePermissions.Single(Function(p) p.Permissions.PermissionID = 4021).Permitted = False
        ' HasChanges turns true as soon as a Permitted flag is edited on the bound list.
        Assert.True(presenter.HasChanges())
        presenter.Update()

        ' After Update the permission check already reflects the edit, without a new login.
        Assert.False(PermissionsManager.HasPermission(4021))
        Assert.True(PermissionsManager.HasPermission(4000))
    End Sub

    <Fact>
    Public Sub ClientSearchListsVisibleClientsAndTheirAppointmentsWithInvoices()
        Dim uow = NewUow()
        Dim clients = Arrange(uow)
        ' Zed has no access row for user 5, so Zed must not appear in the list.
        Dim other As New Client(uow) With {.FirstName = "Zed", .ClientEntryTypeID = 1}
        Dim reason As New CancellationReason(uow) With {.CancellationReason_ = "Sick"}
        Dim invoiced As New Appointments(uow) With {.Client = clients(1), .AppointmentStartTime = Today.AddHours(9)}
        Dim cancelled As New Appointments(uow) With {.Client = clients(1), .AppointmentStartTime = Today.AddHours(10), .AppointmentCancelled = True, .CancellationReasonGUID = reason.CancellationReasonGUID}
        Dim unlinked As New Appointments(uow) With {.Client = clients(1), .AppointmentStartTime = Today.AddHours(8)}
        Dim gl As New GeneralLedger(uow)
        Dim item As New InvoicesItems(uow) With {.Appointment = invoiced, .GeneralLedger = gl}
        Dim empty As New InvoicesItems(uow) With {.Appointment = unlinked}
        uow.CommitChanges()
        ' Raw SQL after the commit overwrites the unlinked item's ledger column, outside the
        ' object layer. The listing still shows DBNull for that appointment.
        uow.ExecuteNonQuery("UPDATE InvoicesItems SET GLGUID = '" & Guid.Empty.ToString() & "' WHERE InvoiceItemGUID = '" & empty.InvoiceItemGUID.ToString() & "'")
        Dim view = Substitute.For(Of IClientSearch)()
        Dim list As ICollection(Of UserVisibleClientList) = Nothing, appts As DataTable = Nothing
        view.ClientList = Arg.Do(Of ICollection(Of UserVisibleClientList))(Sub(l) list = l)
        view.AppointmentList = Arg.Do(Of DataTable)(Sub(t) appts = t)

        Dim presenter As New ClientSearchPresenter(view)
        presenter.GetAppointments(clients(1).ClientGUID)

        ' Only Ann and Bob are listed: Cy is deceased and Zed has no row for user 5.
        Assert.Equal({"Ann", "Bob"}, list.Select(Function(c) c.ClientFirstLastName).ToArray())
        ' Appointments come with the latest start first: 10:00 cancelled, 9:00 invoiced, 8:00
        ' unlinked.
        Assert.Equal({cancelled.AppointmentGUID, invoiced.AppointmentGUID, unlinked.AppointmentGUID}, appts.Rows.Cast(Of DataRow)().Select(Function(r) CType(r("AppointmentGUID"), Guid)).ToArray())
        Assert.Equal("Sick", appts.Rows(0)("CancellationReason"))
        ' The invoiced appointment carries the GUID of the ledger its item points to.
        Assert.Equal(gl.GLGUID, CType(appts.Rows(1)("GLGUID"), Guid))
        Assert.Equal(DBNull.Value, appts.Rows(2)("GLGUID"))
    End Sub

    <Fact>
    Public Sub ClientReportKeepsToTheUsersClientsAndRecentAppointments()
        Dim uow = NewUow()
        Dim clients = Arrange(uow)
        Dim other As New Client(uow) With {.FirstName = "Zed", .ClientEntryTypeID = 1}
        ' Bob's appointment is 10 days old and Ann's is four months old. Cy has none, and Zed is
        ' not user 5's client.
        Dim recent As New Appointments(uow) With {.Client = clients(0), .AppointmentDate = Today.AddDays(-10)}
        Dim old As New Appointments(uow) With {.Client = clients(1), .AppointmentDate = Today.AddMonths(-4)}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClientReports)()
        view.UserID.Returns(5)
        Dim presenter As New ClientReportsPresenter(view)
        ' Each call re-registers the Arg.Do capture, runs the report and returns the first table's
        ' first names sorted.
        Dim names = Function() As String()
                        Dim data As DataSet = Nothing
                        view.reportdata = Arg.Do(Of DataSet)(Sub(d) data = d)
                        presenter.GetReportData()
                        Return data.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("FirstName"))).OrderBy(Function(n) n).ToArray()
                    End Function

        view.filtervalue.Returns(0)
        ' Filter 0 lists every client of user 5, including deceased Cy, but not Zed.
        Assert.Equal({"Ann", "Bob", "Cy"}, names())
        view.Received().ShowFlyout()
        view.filtervalue.Returns(1)
        ' Filter 1 keeps only Bob, whose appointment is 10 days old.
        Assert.Equal({"Bob"}, names())
        view.filtervalue.Returns(6)
        ' Filter 6 also reaches Ann's appointment from four months back. Cy, with no appointment,
        ' drops out.
        Assert.Equal({"Ann", "Bob"}, names())
    End Sub

End Class
