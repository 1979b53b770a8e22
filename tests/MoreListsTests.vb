Imports System.Windows.Forms
Imports vellaLix.Data

Public Class MoreListsTests
    Inherits DatabaseTest

    ''' <summary>The related-records view for one entry, run through the presenter; the view's RelatedRecords come back.</summary>
    Private Shared Function Related(table As ApplicationEnums.MaintenanceTables, Optional id As Guid = Nothing, Optional intId As Integer = 0,
                                    Optional second As Boolean = False) As IRelatedRecords
        Dim view = Substitute.For(Of IRelatedRecords)()
        view.TableToProcess.Returns(table)
        view.RecordID.Returns(id)
        view.IntRecordID.Returns(intId)
        view.SecondTableToCheck.Returns(second)
        ' The presenter does its work in its constructor. It reads the table, IDs and second-table
        ' flag from the view and sets view.RelatedRecords, which the substitute then returns.
        Dim presenter As New RelatedRecordsPresenter(view)
        ' The view is returned rather than the presenter, since its RelatedRecords is what the
        ' tests check. It stays Nothing when the presenter sets no table.
        Return view
    End Function

    <Fact>
    Public Sub ReferrerInUseListsItsReferralsWithClientAndReferrerNames()
        Dim uow = NewUow()
        Dim user = LogIn(uow, 5)
        Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee", .ClientEntryTypeID = 1}
        ' A client of entry type 3 with only a first name.
        Dim fund As New Client(uow) With {.FirstName = "Fund", .ClientEntryTypeID = 3}
        For Each c In {ann, fund}
            Dim access As New ClientAccess(uow) With {.Client = c, .User = user, .Demographics = 1}
        Next
        Dim rob As New Referrers(uow) With {.ReferrerFirstName = "Rob", .ReferrerLastName = "Ray"}
        Dim other As New Referrers(uow) With {.ReferrerFirstName = "Sue"}
        ' Only this referral belongs to the referrer being checked. The other referral names a
        ' different referrer.
        Dim referral As New Referral(uow) With {.Client = ann, .Referrers = rob, .ReferralDetails = "Knee", .ReferralDurationNoOfVisits = 5}
        Dim notHis As New Referral(uow) With {.Client = ann, .Referrers = other}
        uow.CommitChanges()
        Dim clients As ICollection(Of UserVisibleClientList) = Nothing
        Dim view = Substitute.For(Of IRelatedRecords)()
        view.ClientList = Arg.Do(Of ICollection(Of UserVisibleClientList))(Sub(l) clients = l)
        view.TableToProcess.Returns(ApplicationEnums.MaintenanceTables.Referrer)
        view.RecordID.Returns(rob.ReferrerGUID)

        Dim presenter As New RelatedRecordsPresenter(view)

        ' Both clients the user can access are listed, and the one with only a first name is shown
        ' by that name alone.
        Assert.Equal({"Ann Lee", "Fund"}, clients.Select(Function(c) c.ClientFirstLastName).ToArray())
        Dim row = Assert.Single(view.RelatedRecords.Rows.Cast(Of DataRow))
        ' Referrer and client names are each first and last name joined by a space, and the visit
        ' count comes back as the text 5.
        Assert.Equal({"Rob Ray", "Ann Lee", "Knee", "5"}, {row("Referrer"), row("Client"), row("Details"), row("No of Visits")}.Select(Function(v) CStr(v)))
        Assert.Equal(ann.ClientGUID, CType(row("ClientGUID"), Guid))
        ' The referral reason was never set, so its column holds DBNull.
        Assert.Equal(DBNull.Value, row("Referral Reason"))
    End Sub

    <Fact>
    Public Sub EachRunChecksOneTableAndUnknownTablesOnlySayNotConfigured()
        Dim uow = NewUow()
        Dim cash As New PaymentTypes(uow) With {.PaymentType = "Cash"}
        Dim payer As New Client(uow) With {.FirstName = "Bob", .LastName = "Lee", .ClientEntryTypeID = 1, .PreferredPaymentTypeGUID = cash.PaymentTypeGUID}
        Dim booked As New Appointments(uow) With {.Client = payer, .StatusID = 4, .AppointmentDate = #2030-01-02#}
        uow.CommitChanges()

        ' payment types: the ledger by default, clients' preferred payment type on the second run
        Assert.Null(Related(ApplicationEnums.MaintenanceTables.PaymentType, cash.PaymentTypeGUID).RelatedRecords)
        ' With second:=True the same GUID is checked against clients' preferred payment type,
        ' which finds the one client.
        Dim clients = Related(ApplicationEnums.MaintenanceTables.PaymentType, cash.PaymentTypeGUID, second:=True).RelatedRecords
        Assert.Equal("Bob", Assert.Single(clients.Rows.Cast(Of DataRow))("FirstName"))
        ' integer keys go by IntRecordID
        Dim appts = Related(ApplicationEnums.MaintenanceTables.AppointmentStatus, intId:=4).RelatedRecords
        ' The status is matched through IntRecordID 4, the booked appointment's status. The client
        ' name comes back as last name, a comma, then first name.
        Assert.Equal({"Lee, Bob", "2030-01-02"}, {CStr(appts.Rows(0)("ClientName")), CDate(appts.Rows(0)("AppointmentDate")).ToString("yyyy-MM-dd")})

        Using boxes As New MessageBoxes(DialogResult.OK)
            ' Holiday has no check configured, so the run only shows one message box.
            Dim view = Related(ApplicationEnums.MaintenanceTables.Holiday, Guid.NewGuid())
            ' The message ends with the table's numeric enum value followed by - not configured.
            Assert.EndsWith(": " & CInt(ApplicationEnums.MaintenanceTables.Holiday) & " - not configured", Assert.Single(boxes.Texts))
            ' No table is handed to the view for a table that is not configured.
            view.DidNotReceive().RelatedRecords = Arg.Any(Of DataTable)()
        End Using
    End Sub

    <Fact>
    Public Sub AlertGroupInUseListsItsAlertTypesAndAnUnusedOneNone()
        Dim used = Guid.NewGuid(), unused = Guid.NewGuid()
        Dim uow = NewUow()
        ' Groups and types are inserted with SQL. One group has an alert type and the other has
        ' none.
        uow.ExecuteNonQuery($"INSERT INTO AlertGroup (AlertGroupGUID, AlertGroup) VALUES ('{used}', 'Medical'), ('{unused}', 'Billing')")
        uow.ExecuteNonQuery($"INSERT INTO AlertType (AlertTypeGUID, AlertGroupGUID, AlertType) VALUES ('{Guid.NewGuid()}', '{used}', 'Allergy')")

        Assert.Equal("Allergy", Assert.Single(Related(ApplicationEnums.MaintenanceTables.AlertGroup, used).RelatedRecords.Rows.Cast(Of DataRow))("AlertType"))
        ' A group with no alert types yields no table, so RelatedRecords stays Nothing.
        Assert.Null(Related(ApplicationEnums.MaintenanceTables.AlertGroup, unused).RelatedRecords)
    End Sub

    <Fact>
    Public Sub ClientPickerOffersTheUsersOwnClients()
        Dim uow = NewUow()
        Dim user = LogIn(uow, 5)
        Dim ann As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        Dim zed As New Client(uow) With {.FirstName = "Zed", .ClientEntryTypeID = 1}
        Dim fund As New Client(uow) With {.FirstName = "Fund", .ClientEntryTypeID = 3}
        ' Access goes to the first client and to the entry-type-3 client. The middle client gets
        ' none.
        For Each c In {ann, fund}
            Dim access As New ClientAccess(uow) With {.Client = c, .User = user, .Demographics = 1}
        Next
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClientSelect)()

        Dim presenter As New ClientSelectPresenter(view)

        ' Only the client the user can access that has entry type 1 is offered. The client without
        ' access and the entry-type-3 client are both left out.
        Assert.Equal({ann.ClientGUID}, view.ClientList.Select(Function(c) c.ClientGUID).ToArray())
        ' The presenter exposes the same list object it gave the view, not a copy.
        Assert.Same(view.ClientList, presenter.ClientList)
    End Sub

End Class
