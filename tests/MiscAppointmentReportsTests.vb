Imports vellaLix.Data

''' <summary>
''' Checks the appointment summary and no-future-bookings presenters against rows saved in a fresh
''' unit of work. The view is stubbed, and each DataTable the presenter assigns to it is captured
''' for the asserts.
''' </summary>
Public Class MiscAppointmentReportsTests
    Inherits MiscTest

    ''' <summary>
    ''' Builds a one-hour appointment with practitioner 5 (the user logged in by these tests), type
    ''' 1, not cancelled, and TypeID and StatusID 0. Callers commit it later.
    ''' </summary>
    Private Shared Function Appt(uow As UnitOfWork, client As Client, at As Date, Optional practitioner As Integer = 5, Optional type As Integer = 1,
                                 Optional cancelled As Boolean = False, Optional typeID As Integer = 0, Optional status As Integer = 0) As Appointments
        Return New Appointments(uow) With {.Client = client, .AppointmentDate = at, .AppointmentStartTime = at, .AppointmentEndTime = at.AddHours(1),
            .PractitionerID = practitioner, .AppointmentTypeID = type, .AppointmentCancelled = cancelled, .TypeID = typeID, .StatusID = status}
    End Function

    <Fact>
    Public Sub AppointmentSummaryListsTheRangeByType()
        LogIn(5, ApplicationEnums.Permissions.CanViewAllAppointments)
        Dim uow = NewUow()
        Dim ann = Person(uow, "Ann"), meeting = Person(uow, "Team")
        Dim arrived As New AppointmentStatus(uow) With {.DisplayName = "Arrived"}
        ' Committing first gives the status its stored Id before the next line copies that Id into
        ' StatusID.
        uow.CommitChanges()
        Appt(uow, ann, #3/5/2024 10:00:00 AM#, status:=arrived.Id)
        Appt(uow, meeting, #3/6/2024#, type:=2)
        ' TypeID 4 is expected to be kept out of every list below, since even the All call returns
        ' only two rows.
        Appt(uow, ann, #3/7/2024#, typeID:=4)
        ' This is one day past the EndDate of 3/10, so it is never listed.
        Appt(uow, ann, #3/11/2024#)
        uow.CommitChanges()
        Dim view = Substitute.For(Of IAppointmentSummaryReport)()
        view.StartDate.Returns(#3/1/2024#)
        view.EndDate.Returns(#3/10/2024#)
        Dim list As DataTable = Nothing
        ' Arg.Do keeps the latest DataTable set on AppointmentList, so list always reflects the
        ' last presenter call.
        view.AppointmentList = Arg.Do(Of DataTable)(Sub(t) list = t)
        Dim presenter As New AppointmentSummaryReportPresenter(view)

        presenter.GetAppointmentList(ApplicationEnums.AppointmentTypes.Appointments)
        ' Only the 3/5 visit qualifies. Its row carries both name orders, the practitioner's full
        ' name and the status display name looked up from StatusID.
        Assert.Equal({"Ann Lee", "Lee, Ann", "Pat Doe", "Arrived"}, {"ClientFirstLastName", "ClientLastFirstName", "PractitionerFullName", "Appointment Status"}.Select(Function(c) list.Rows.Cast(Of DataRow).Single()(c)))
        presenter.GetAppointmentList(ApplicationEnums.AppointmentTypes.Meetings)
        Assert.Equal({"Team Lee"}, Column(list, "ClientFirstLastName"))
        presenter.GetAppointmentList(ApplicationEnums.AppointmentTypes.All)
        Assert.Equal(2, list.Rows.Count)
        view.DidNotReceive().ShowFlyout()
    End Sub

    <Fact>
    Public Sub AppointmentSummaryWithoutPermissionKeepsClientsTheUserMaySee()
        LogIn(5)
        Dim uow = NewUow()
        Dim other As New Users(uow) With {.UserID = 6, .UserFirstName = "Kim", .UserLastName = "Ray"}
        Dim ann = Person(uow, "Ann"), bob = Person(uow, "Bob"), cy = Person(uow, "Cy")
        uow.CommitChanges()
        ' The differing Access values for the first two clients, and the lack of any Access row
        ' for the third, decide which of the four visits survive below.
        Access(uow, ann, 5, 1)
        Access(uow, bob, 5, 2)
        Appt(uow, ann, #3/2/2024#)
        Appt(uow, ann, #3/3/2024#, practitioner:=6)
        Appt(uow, bob, #3/4/2024#, practitioner:=6)
        Appt(uow, cy, #3/5/2024#)
        uow.CommitChanges()
        Dim view = Substitute.For(Of IAppointmentSummaryReport)()
        view.StartDate.Returns(#3/1/2024#)
        view.EndDate.Returns(#3/10/2024#)
        view.UserID.Returns(5)
        Dim list As DataTable = Nothing
        view.AppointmentList = Arg.Do(Of DataTable)(Sub(t) list = t)

        Call New AppointmentSummaryReportPresenter(view).GetAppointmentList(ApplicationEnums.AppointmentTypes.All)

        ' The expected rows are the first client with user 5 and the second client with user 6.
        ' The first client's visit with user 6 and every visit of the third client drop out. The
        ' rows are sorted because their order is not part of the check.
        Assert.Equal({"Ann Lee/Pat Doe", "Bob Lee/Kim Ray"}, list.Rows.Cast(Of DataRow).Select(Function(r) r("ClientFirstLastName") & "/" & r("PractitionerFullName")).OrderBy(Function(s) s))
        ' Without the view-all permission, the flyout is expected to be shown.
        view.Received().ShowFlyout()
    End Sub

    <Fact>
    Public Sub NoFutureBookingsListsEachClientsLastVisitWithContactDetails()
        LogIn(5, 1016)
        Dim uow = NewUow()
        Dim ann = Person(uow, "Ann"), bob = Person(uow, "Bob"), cy = Person(uow, "Cy")
        Dim home As New PhoneType(uow) With {.PhoneType_ = "Home"}, mobile As New PhoneType(uow) With {.PhoneType_ = "Mobile"}
        Dim p1 As New Phone(uow) With {.Client = ann, .PhoneType = home, .PhoneNo = "9555 1111"}, p2 As New Phone(uow) With {.Client = ann, .PhoneType = mobile, .PhoneNo = "0400 000 000"}
        ' Only the primary address is expected in the report, not the older one.
        Dim e1 As New Email(uow) With {.Client = ann, .EmailAddress = "old@x"}, e2 As New Email(uow) With {.Client = ann, .EmailAddress = "ann@x", .PrimaryEmail = True}
        Dim vic As New StateRegion(uow) With {.StateRegion_ = "VIC"}
        uow.CommitChanges()
        Dim ad As New Address(uow) With {.Client = ann, .AddressType = New AddressType(uow) With {.AddressType_ = "Home"}, .AddressLine1 = "1 Main St",
            .Postcode = New Postcode(uow) With {.Postcode_ = "3000", .Suburb = "Town", .StateRegion = vic}}
        Appt(uow, ann, #3/5/2024#)
        ' 3/20 is this client's last visit in the range and nothing follows it, so it becomes the
        ' row's AppointmentDate.
        Appt(uow, ann, #3/20/2024#)
        Appt(uow, bob, #3/10/2024#)
        ' The 4/5 booking after the range keeps this client off the report.
        Appt(uow, bob, #4/5/2024#)
        ' A client whose only visit is cancelled is not listed.
        Appt(uow, cy, #3/12/2024#, cancelled:=True)
        uow.CommitChanges()
        Dim view = Substitute.For(Of IAppointmentSummaryReport)()
        view.StartDate.Returns(#3/1/2024#)
        view.EndDate.Returns(#3/31/2024#)
        Dim list As DataTable = Nothing
        view.AppointmentList = Arg.Do(Of DataTable)(Sub(t) list = t)
        Dim presenter As New NoFutureBookingsSummaryReportPresenter(view)

        presenter.GetNoFutureAppointmentList()
        Dim row = list.Rows.Cast(Of DataRow).Single()
        ' No work phone was added, so that column is DBNull.
        Assert.Equal(New Object() {#3/20/2024#, "Ann Lee", "ann@x", "9555 1111", DBNull.Value, "0400 000 000", "1 Main St, Town, VIC-3000"},
                     {"AppointmentDate", "ClientFirstLastName", "EmailAddress", "HomePhoneNo", "WorkPhoneNo", "MobilePhoneNo", "HomeAddress"}.Select(Function(c) row(c)))
        view.DidNotReceive().ShowFlyout()

        ' The same presenter is reused here. Under user 6 the report stays empty until an Access
        ' row is added after construction, so each call requeries the current login and access.
        LogIn(6)
        view.UserID.Returns(6)
        presenter.GetNoFutureAppointmentList()
        Assert.Equal(0, list.Rows.Count)
        Access(uow, ann, 6, 4)
        uow.CommitChanges()
        presenter.GetNoFutureAppointmentList()
        Assert.Equal({"Ann Lee"}, Column(list, "ClientFirstLastName"))
        view.Received().ShowFlyout()
    End Sub

End Class
