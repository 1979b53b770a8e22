Imports DevExpress.XtraScheduler
Imports vellaLix.Data

Public Class SchedulerAppointmentBookTests
    Inherits DatabaseTest
    Implements IDisposable

    ''' <summary>
    ''' A fixed day, so the interval tests do not depend on the clock.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2026, 3, 2)

    ''' <summary>
    ''' Makes a one-hour appointment for practitioner 7 whose AppointmentDate is the start's date;
    ''' typeID defaults to 0.
    ''' </summary>
    Private Shared Function Appt(uow As UnitOfWork, start As Date, Optional typeID As Integer = 0) As Appointments
        Return New Appointments(uow) With {.AppointmentDate = start.Date, .AppointmentStartTime = start, .AppointmentEndTime = start.AddHours(1),
                                           .PractitionerID = 7, .TypeID = typeID}
    End Function

    ''' <summary>Users 5 (logged in) and 7 (practitioner shown to 5), disabled user 8, two statuses, three appointments.</summary>
    Private Function Arrange() As Appointments()
        Dim uow = NewUow()
        Dim u5 As New Users(uow) With {.UserID = 5, .UserFirstName = "Zoe", .UserLastName = "Front", .UserEnabled = True}
        Dim u7 As New Users(uow) With {.UserID = 7, .UserFirstName = "Ann", .UserLastName = "Lee", .UserEnabled = True}
        Dim u8 As New Users(uow) With {.UserID = 8, .UserFirstName = "Old", .UserEnabled = False}
        ' Both practitioners are made visible to user 5, but user 8 is disabled, so Practitioners
        ' is expected to hold only 7.
        Dim cv7 As New CalendarVisibility(uow) With {.User = u5, .Practitioner = u7, .ShowCalendar = True}
        Dim cv8 As New CalendarVisibility(uow) With {.User = u5, .Practitioner = u8, .ShowCalendar = True}
        ' Only this active status should reach StatusList. Its ARGB value is what the scheduler
        ' test reads back from the status brush.
        Dim booked As New AppointmentStatus(uow) With {.DisplayName = "Booked", .Color = &HFF0000FF}
        Dim retired As New AppointmentStatus(uow) With {.DisplayName = "Retired", .Inactive = True}
        ' The first row falls inside the 7-day interval the tests use, and the second, 20 days
        ' later, falls outside it. The third is 40 days earlier but carries type 1.
        Dim rows = {Appt(uow, Day.AddHours(9)), Appt(uow, Day.AddDays(20).AddHours(9)), Appt(uow, Day.AddDays(-40).AddHours(9), 1)}
        uow.CommitChanges()
        ' Sets the registry user to 5, the user the visibility rows belong to; Dispose clears it
        ' after each test.
        MPLicense.Config.SetRegistryValue("UserID", "5")
        Return rows
    End Function

    Private Shared Function NewView(interval As TimeInterval) As IAppointmentBook
        Dim view = Substitute.For(Of IAppointmentBook)()
        view.UserID.Returns(5)
        view.SelectedDate.Returns(Day)
        view.MPS.Returns(New MPSettings())
        view.OldInterval.Returns(interval)
        Return view
    End Function

    <Fact>
    Public Sub ShowLoadsCalendarsStatusesUsersAndTheIntervalsAppointments()
        Dim rows = Arrange()
        Dim view = NewView(New TimeInterval(Day, Day.AddDays(7)))
        Dim presenter As New AppointmentBookPresenter(view, False)
        presenter.Init()
        presenter.GetAppointments()

        Assert.Equal({7}, view.Practitioners.Cast(Of ViewRecord)().Select(Function(r) CInt(r("PractitionerID"))))
        Assert.Equal({"Booked"}, view.StatusList.Select(Function(s) s.DisplayName))
        ' Disabled user 8 is left out, and the expected order is by displayed name, not by UserID
        ' or last name.
        Assert.Equal({"Ann Lee", "Zoe Front"}, view.UserList.Select(Function(u) u.UserFirstLastName))
        ' the day in the interval, and the typed row whatever its date
        Assert.Equal({rows(0).AppointmentGUID, rows(2).AppointmentGUID}.OrderBy(Function(g) g),
                     view.AppointmentList.Select(Function(a) a.AppointmentGUID).OrderBy(Function(g) g))
    End Sub

    <Fact>
    Public Sub ConsultColoursAreTheItemsStoredColours()
        Dim uow = NewUow()
        Dim item As New Items(uow) With {.ItemDescription = "Consult", .ItemColour = &HFF00FF00}
        uow.CommitChanges()
        ' No interval is given because only Init runs, and Init fills ConsultColourList keyed by
        ' ItemGUID.
        Dim view = NewView(Nothing)
        Call New AppointmentBookPresenter(view, False).Init()
        Assert.Equal(&HFF00FF00, view.ConsultColourList(item.ItemGUID))
    End Sub

    <Fact>
    Public Sub TheSchedulerShowsTheStatusAndLocationColours()
        Arrange()
        Dim uow = NewUow()
        Dim clinic As New Locations(uow) With {.Location = "Clinic", .LocationColour = &HFFFF0000}
        uow.CommitChanges()
        Dim view = NewView(Nothing)
        Call New AppointmentBookPresenter(view, False).Init()
        Dim scheduler As New MPSchedulerControl() With {.Storage = New SchedulerStorage()}
        ' Statuses come from the presenter's list, so the inactive status is absent and Single
        ' holds. Labels come straight from the stored locations.
        scheduler.StatusDataSource = view.StatusList
        scheduler.LabelsDataSource = New XPCollection(Of Locations)(NewUow())
        Assert.Equal(&HFF0000FF, DirectCast(scheduler.Storage.Appointments.Statuses.Single().Brush, Drawing.SolidBrush).Color.ToArgb())
        Assert.Equal(&HFFFF0000, scheduler.Storage.Appointments.Labels.Single().Color.ToArgb())
    End Sub

    <Fact>
    Public Sub WithNoIntervalTheBookSpansThirtyDaysBackToNinetyAhead()
        Dim uow = NewUow()
        ' Offsets are from now: days -29 and 89 fall inside the default window, while -31 and 91
        ' fall just outside it.
        Dim kept = Appt(uow, Date.Now.AddDays(-29))
        Appt(uow, Date.Now.AddDays(-31))
        Appt(uow, Date.Now.AddDays(91))
        Dim ahead = Appt(uow, Date.Now.AddDays(89))
        uow.CommitChanges()
        Dim view = NewView(Nothing)
        Dim presenter As New AppointmentBookPresenter(view, False)
        ' GetAppointments runs here without Init and without Arrange.
        presenter.GetAppointments()
        Assert.Equal({kept.AppointmentGUID, ahead.AppointmentGUID}.OrderBy(Function(g) g),
                     view.AppointmentList.Select(Function(a) a.AppointmentGUID).OrderBy(Function(g) g))
    End Sub

    <Fact>
    Public Sub SaveCommitsCalendarMovesRemovalsAndReminders()
        Dim rows = Arrange()
        Dim view = NewView(New TimeInterval(Day, Day.AddDays(7)))
        Dim presenter As New AppointmentBookPresenter(view, False)
        presenter.Init()
        presenter.GetAppointments()

        ' the form binds the list to its scheduler; the user drags the first appointment to practitioner 5, an hour later
        Dim storage As New SchedulerStorage()
        ' These are mapped as the book's form maps them, so changes to the scheduler appointment
        ' write through to the Appointments object behind it.
        storage.Appointments.Mappings.Start = "AppointmentStartTime"
        storage.Appointments.Mappings.End = "AppointmentEndTime"
        storage.Appointments.Mappings.ResourceId = "PractitionerID"
        storage.Appointments.DataSource = view.AppointmentList
        ' Only the first row lies on that day, since the typed row is 40 days earlier.
        Dim moved = storage.GetAppointments(Day, Day.AddDays(1)).Single()
        moved.Start = Day.AddHours(10)
        moved.End = Day.AddHours(11)
        moved.ResourceId = 5
        ' The reminder flags are positional. The False one must be email, since only email is
        ' expected off below.
        presenter.AddAppointmentReminder(DirectCast(storage.GetObjectRow(moved), Appointments), True, False, True)
        ' Taking the typed row out of the list is how a removal reaches UpdateAppointments, which
        ' then deletes it from the database.
        view.AppointmentList.Remove(view.AppointmentList.Single(Function(a) a.TypeID = 1))
        presenter.UpdateAppointments()

        ' A new unit of work, so the checks read committed rows rather than the book's cached
        ' objects.
        Dim check = NewUow()
        Dim saved = check.GetObjectByKey(Of Appointments)(rows(0).AppointmentGUID)
        Assert.Equal({Day.AddHours(10), Day.AddHours(11)}, {saved.AppointmentStartTime, saved.AppointmentEndTime})
        Assert.Equal(5, saved.PractitionerID)
        Assert.Null(check.GetObjectByKey(Of Appointments)(rows(2).AppointmentGUID))
        ' The reminder is looked up by its appointment's GUID.
        Dim reminder = check.GetObjectByKey(Of AppointmentReminder)(rows(0).AppointmentGUID)
        Assert.True(reminder.AppointmentSMSReminder AndAlso reminder.AppointmentPhoneReminder AndAlso Not reminder.AppointmentEmailReminder)
    End Sub

    <Fact>
    Public Sub CalendarVisibilityIsSavedAndAMissingRowIsReadOnly()
        Arrange()
        Dim view = NewView(Nothing)
        Dim presenter As New AppointmentBookPresenter(view, False)
        ' Stores false on user 5's visibility row for practitioner 7, the row Arrange made.
        presenter.SavePractitioner(7, False)
        Dim check = NewUow()
        Assert.False(New XPCollection(Of CalendarVisibility)(check).Single(Function(c) c.Practitioner.UserID = 7).ShowCalendar)
        Assert.False(presenter.PractitionerIsReadonly(7))
        ' Practitioner 7 has a visibility row and is editable; 99 has none, so it is read-only.
        Assert.True(presenter.PractitionerIsReadonly(99))
    End Sub

    ''' <summary>
    ''' Clears the UserID registry value that Arrange sets, after each test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        MPLicense.Config.SetRegistryValue("UserID", "")
    End Sub

End Class
