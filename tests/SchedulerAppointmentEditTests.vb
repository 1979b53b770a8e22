Imports DevExpress.XtraScheduler
Imports vellaLix.Data

Public Class SchedulerAppointmentEditTests
    Inherits DatabaseTest

    Private Shared ReadOnly Day As New Date(2026, 3, 2)

    ''' <summary>The appointment book's scheduler, bound to the book's appointments as its form binds them.</summary>
    Friend Shared Function BookScheduler(appointments As Object) As MPSchedulerControl
        Dim storage As New SchedulerStorage()
        With storage.Appointments
            .Mappings.Start = "AppointmentStartTime"
            .Mappings.End = "AppointmentEndTime"
            .Mappings.AllDay = "AllDay"
            .Mappings.ResourceId = "PractitionerID"
            For Each field In {"Client", "AppointmentTypeID", "AppointmentReferralGUID", "AppointmentNotes", "AppointmentCancelled",
                               "CancellationReasonGUID", "ClientHasArrived", "ReminderSent", "AppointmentInvoiced", "AppointmentCreated",
                               "AppointmentCreatedBy", "AppointmentConfirmationLetter", "AppointmentConfirmationLetterSent",
                               "AppointmentConfirmationLetterDate", "OutlookEntryID"}
                .CustomFieldMappings.Add(New AppointmentCustomFieldMapping(field, field))
            Next
            .CustomFieldMappings.Add(New AppointmentCustomFieldMapping("ItemGUID", "AppointmentItemGUID"))
            .DataSource = appointments
        End With
        Return New MPSchedulerControl() With {.Storage = storage}
    End Function

    ''' <summary>A practitioner schedule's storage, bound to blocks' Start, End and PractitionerID.</summary>
    Private Shared Function ScheduleStorage(blocks As Object) As SchedulerStorage
        Dim schedule As New SchedulerStorage()
        schedule.Appointments.Mappings.Start = "Start"
        schedule.Appointments.Mappings.End = "End"
        schedule.Appointments.Mappings.ResourceId = "PractitionerID"
        schedule.Appointments.DataSource = blocks
        Return schedule
    End Function

    ''' <summary>
    ''' Loads one day from the fixed day without Init. The edit presenter is handed the book's list
    ''' and unit of work, so edits are committed by the book's UpdateAppointments after
    ''' ApplyChanges.
    ''' </summary>
    Private Shared Function OpenBook() As AppointmentBookPresenter
        Dim bookView = Substitute.For(Of IAppointmentBook)()
        bookView.MPS.Returns(New MPSettings())
        bookView.OldInterval.Returns(New TimeInterval(Day, Day.AddDays(1)))
        Dim book As New AppointmentBookPresenter(bookView, False)
        book.GetAppointments()
        Return book
    End Function

    ''' <summary>
    ''' The form edits apt inside this scheduler. UserID 5 is recorded as the creator of a new
    ''' appointment.
    ''' </summary>
    Private Shared Function EditView(scheduler As MPSchedulerControl, apt As Appointment) As IAppointmentEdit
        Dim view = Substitute.For(Of IAppointmentEdit)()
        view.UserID.Returns(5)
        view.schedular.Returns(scheduler)
        view.apt.Returns(apt)
        Return view
    End Function

    <Fact>
    Public Sub EditingAnAppointmentSavesTheFormsValuesAndReminder()
        Dim uow = NewUow()
        ' GetClient copies this SMS_Reminder onto the view.
        Dim client As New Client(uow) With {.FirstName = "Ivy", .SMS_Reminder = True}
        Dim row As New Appointments(uow) With {.AppointmentDate = Day, .AppointmentStartTime = Day.AddHours(9), .AppointmentEndTime = Day.AddHours(10), .PractitionerID = 7}
        ' A stored SMS reminder, which the form must report on open without counting it as a
        ' change.
        Dim stored As New AppointmentReminder(uow) With {.Appointment = row, .AppointmentSMSReminder = True}
        uow.CommitChanges()

        Dim book = OpenBook()
        Dim scheduler = BookScheduler(book.AppointmentList)
        ' The scheduler holds only the one appointment the book loaded.
        Dim view = EditView(scheduler, scheduler.Storage.Appointments.Items.Single())
        view.ClientGUID.Returns(client.ClientGUID)
        Dim form As New AppointmentEditPresenter(view, book.AppointmentList.Single(), book.UowAppts)
        Assert.False(form.IsNewAppointment)
        Assert.True(form.SMSReminder)
        Assert.False(form.IsAppointmentChanged())

        form.GetClient()
        ' GetClient found the client by the view's ClientGUID and set the view's SMS flag from it.
        view.Received().SMSReminder = True
        form.Start = Day.AddHours(11)
        form.End = Day.AddHours(12)
        form.AppointmentNotes = "Knee review"
        ' Turning email on keeps the stored SMS flag, so both come back true.
        form.EmailReminder = True
        Assert.True(form.IsAppointmentChanged())
        form.ApplyChanges()
        ' ApplyChanges works in the book's unit of work; this commit is what reaches the database.
        book.UpdateAppointments()

        Dim check = NewUow()
        Dim saved = check.GetObjectByKey(Of Appointments)(row.AppointmentGUID)
        Assert.Equal({Day.AddHours(11), Day.AddHours(12)}, {saved.AppointmentStartTime, saved.AppointmentEndTime})
        Assert.Equal("Knee review", saved.AppointmentNotes)
        Assert.Equal(client.ClientGUID, saved.Client.ClientGUID)
        Dim reminder = check.GetObjectByKey(Of AppointmentReminder)(row.AppointmentGUID)
        Assert.True(reminder.AppointmentEmailReminder AndAlso reminder.AppointmentSMSReminder)
    End Sub

    <Fact>
    Public Sub ANewAppointmentIsSavedWithItsDefaults()
        Dim book = OpenBook()
        Dim scheduler = BookScheduler(book.AppointmentList)
        Dim apt As New Appointment() With {.Start = Day.AddHours(14), .End = Day.AddHours(15), .ResourceId = 7}
        ' No Appointments row is passed, which makes the form treat apt as a new appointment.
        Dim form As New AppointmentEditPresenter(EditView(scheduler, apt), Nothing, book.UowAppts)
        Assert.True(form.IsNewAppointment)
        form.AppointmentNotes = "First visit"
        form.ApplyChanges()
        book.UpdateAppointments()

        Dim saved = New XPCollection(Of Appointments)(NewUow()).Single()
        Assert.Equal({Day.AddHours(14), Day.AddHours(15)}, {saved.AppointmentStartTime, saved.AppointmentEndTime})
        ' The practitioner comes from ResourceId, the creator from the view's UserID, and the type
        ' defaults to 0.
        Assert.Equal({7, 5, 0}, {saved.PractitionerID, saved.AppointmentCreatedBy, saved.AppointmentTypeID})
        Assert.Equal("First visit", saved.AppointmentNotes)
        ' AppointmentCreated is set from the clock during the edit, so it falls within the last
        ' few minutes.
        Assert.True(saved.AppointmentCreated > Date.Now.AddMinutes(-5))
        ' the book's next load of that day shows it
        book.GetAppointments()
        Assert.Equal(saved.AppointmentGUID, book.AppointmentList.Single().AppointmentGUID)
    End Sub

    <Fact>
    Public Sub ReferralPickListHoldsTheClientsReferralsWithTheReferrerNamedAsSet()
        Dim uow = NewUow()
        Dim client As New Client(uow) With {.FirstName = "Ivy"}
        Dim referrer As New Referrers(uow) With {.ReferrerFirstName = "Tom", .ReferrerLastName = "Hart"}
        Dim mine As New Referral(uow) With {.Client = client, .Referrers = referrer, .EAPReferralNumber = "R1"}
        ' A referral by the same referrer for another client, which must not appear in the pick
        ' list.
        Dim other As New Referral(uow) With {.Client = New Client(uow), .Referrers = referrer}
        uow.CommitChanges()
        Dim view = EditView(BookScheduler(Nothing), New Appointment())
        view.ClientGUID.Returns(client.ClientGUID)
        Dim form As New AppointmentEditPresenter(view, Nothing, NewUow())

        MPLicense.Config.SetRegistryValue("ClientNameLastFirst", "")
        Dim list = form.GetReferrals()
        Assert.Equal({mine.ReferralGUID}, list.Cast(Of DataViewRecord)().Select(Function(r) CType(r("ReferralGUID"), Guid)))
        Assert.Equal({"Tom Hart", "R1"}, {list(0)("ReferrerFullName"), list(0)("EAPReferralNumber")})
        ' Set to "True", the referrer is named last name first.
        MPLicense.Config.SetRegistryValue("ClientNameLastFirst", "True")
        Assert.Equal("Hart Tom", form.GetReferrals()(0)("ReferrerFullName"))
        ' Restores the value set at the start of this test, which gave first-last names.
        MPLicense.Config.SetRegistryValue("ClientNameLastFirst", "")
    End Sub

    <Fact>
    Public Sub TimeIsValidInsideTheMergedBlocksOfThePractitionerElseTheUserDecides()
        Dim blocks As New DataTable()
        blocks.Columns.Add("Start", GetType(Date))
        blocks.Columns.Add("End", GetType(Date))
        blocks.Columns.Add("PractitionerID", GetType(Integer))
        ' Two touching blocks for practitioner 7 act as one block from 9 to 17. The block for 8
        ' does not count, since the appointment is 7's.
        blocks.Rows.Add(Day.AddHours(9), Day.AddHours(12), 7)
        blocks.Rows.Add(Day.AddHours(12), Day.AddHours(17), 7)
        blocks.Rows.Add(Day.AddHours(8), Day.AddHours(20), 8)
        Dim schedule = ScheduleStorage(blocks)

        ' 11:30 to 12:30 crosses the 12:00 seam, so it passes only if the two blocks are merged.
        Dim apt As New Appointment() With {.Start = Day.AddHours(11.5), .End = Day.AddHours(12.5), .ResourceId = 7}
        Dim view = EditView(BookScheduler(Nothing), apt)
        view.practitionerSchedule.Returns(schedule)
        Dim form As New AppointmentEditPresenter(view, Nothing, NewUow())
        Assert.True(form.IsAppointmentTimeValid())
        ' A time inside the blocks never asks the user.
        view.DidNotReceive().ContinueWithInvalidTime()

        ' 16:30 to 17:30 runs past the merged block's 17:00 end.
        form.Start = Day.AddHours(16.5)
        form.End = Day.AddHours(17.5)
        ' The user answers No, then Yes: the first check returns false and the second true, so an
        ' invalid time stands only when the user agrees.
        view.ContinueWithInvalidTime().Returns(False, True)
        Assert.False(form.IsAppointmentTimeValid())
        Assert.True(form.IsAppointmentTimeValid())
    End Sub

    <Fact>
    Public Sub ABlockInsideAnotherDoesNotShortenIt()
        Dim uow = NewUow()
        ' The 10 to 11 block lies inside 9 to 17. Merging must keep the end at 17, so 14 to 15 is
        ' still inside.
        Dim schedule = ScheduleStorage({New PractitionerSchedule(uow) With {.PractitionerID = 7, .Start = Day.AddHours(9), .End = Day.AddHours(17)},
                                        New PractitionerSchedule(uow) With {.PractitionerID = 7, .Start = Day.AddHours(10), .End = Day.AddHours(11)}})
        Dim view = EditView(BookScheduler(Nothing), New Appointment() With {.Start = Day.AddHours(14), .End = Day.AddHours(15), .ResourceId = 7})
        view.practitionerSchedule.Returns(schedule)
        Assert.True(New AppointmentEditPresenter(view, Nothing, uow).IsAppointmentTimeValid())
        view.DidNotReceive().ContinueWithInvalidTime()
    End Sub

    <Fact>
    Public Sub ABlockAppliedInTheScheduleEditorIsStoredAndReadBack()
        Dim view = Substitute.For(Of IPractitionerSchedule)()
        Dim schedules As New PractitionerSchedulePresenter(view)
        ' The storage binds to the view's ScheduleList as read after the presenter is built.
        Dim scheduler As New MPSchedulerControl() With {.Storage = ScheduleStorage(view.ScheduleList)}
        Dim editView = Substitute.For(Of IPractitionerScheduleEditView)()
        editView.schedular.Returns(scheduler)
        editView.apt.Returns(New Appointment() With {.Start = Day.AddHours(9), .End = Day.AddHours(12), .ResourceId = 7})
        Dim form As New PractitionerScheduleEditPresenter(editView)
        ' ApplyChanges writes apt's times and resource into the scheduler's storage, and
        ' UpdateSchedule then commits them.
        form.ApplyChanges()
        schedules.UpdateSchedule()

        Dim saved = New XPCollection(Of PractitionerSchedule)(NewUow()).Single()
        Assert.Equal({Day.AddHours(9), Day.AddHours(12)}, {saved.Start, saved.End})
        Assert.Equal(7, saved.PractitionerID)
    End Sub

End Class
