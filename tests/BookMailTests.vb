Imports System.IO
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports vellaLix.Data

Public Class BookMailTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Waits up to ten seconds for the capture task; on timeout it returns a fixed text, so the
    ''' following Contains checks fail with a readable value instead of blocking.
    ''' </summary>
    Private Shared Function Received(sink As Threading.Tasks.Task(Of String)) As String
        Return If(sink.Wait(10000), sink.Result, "nothing received")
    End Function

    <Fact>
    Public Sub AppointmentChangeIsMailedToBothPractitionersOfATransferButNotToTheUserWhoMadeIt()
        Dim uow = NewUow()
        ' Users 7 and 8 opt in to change emails; user 9 does not.
        Dim ann As New Users(uow) With {.UserID = 7, .UserFirstName = "Ann", .UserLastName = "Lee", .UserEmailAddress = "ann@clinic.example", .SendEmailOnAppointmentChanges = True}
        Dim bob As New Users(uow) With {.UserID = 8, .UserFirstName = "Bob", .UserLastName = "Ray", .UserEmailAddress = "bob@clinic.example", .SendEmailOnAppointmentChanges = True}
        Dim quiet As New Users(uow) With {.UserID = 9, .UserFirstName = "Cy", .UserEmailAddress = "cy@clinic.example"}
        uow.CommitChanges()
        Dim book As New AppointmentBookPresenter(Substitute.For(Of IAppointmentBook)(), False)
        Dim sink = SmtpSink(18611)

        ' The change is made by user 5, who is neither practitioner, and the appointment moves
        ' from user 8 to user 7; the pipe-separated result carries the status in field 0 and the
        ' subject in field 2.
        Dim result = book.Send_Email_On_AppointmentChange(Settings(18611), AppointmentBookPresenter.AppointmentChangeType.Edited, ann, "2/03/2026 9:00", "2/03/2026 10:00",
                                                          "Ivy Kent", "Room 1", "Desk", 5, bob)
        Dim mail = Received(sink)
        Assert.Equal({"succeeded", "Modified Appointment - Ivy Kent on 2/03/2026 9:00"}, {result.Split("|"c)(0), result.Split("|"c)(2)})
        ' Both practitioners appear as recipients and share one greeting, so a single mail goes to
        ' both.
        Assert.Contains("RCPT TO:<ann@clinic.example>", mail)
        Assert.Contains("RCPT TO:<bob@clinic.example>", mail)
        Assert.Contains("Dear Ann Lee and Bob Ray,", mail)
        Assert.Contains("transferred from   Bob Ray   to   Ann Lee", mail)

        ' User 7 making the change herself, and user 9 who never opted in, both yield a result
        ' starting with "not sent|".
        For Each sentBy In {7, 5}   ' the practitioner changed it herself; nobody opted in
            Dim other = If(sentBy = 7, ann, quiet)
            Assert.StartsWith("not sent|", book.Send_Email_On_AppointmentChange(Settings(18612), AppointmentBookPresenter.AppointmentChangeType.Cancelled, other, "", "", "Ivy Kent", "", "Desk", sentBy, Nothing))
        Next
    End Sub

    ''' <summary>The reminders view on the arranged appointment of MessagingSmsTests.</summary>
    Private Shared Function ReminderView(apptGuid As Guid, mps As MPSettings) As IAppointmentsReminders
        Dim view = Substitute.For(Of IAppointmentsReminders)()
        view.MPS.Returns(mps)
        Dim uow = NewUow()
        ' The reminder is fetched with the appointment's own GUID as its key, from the same unit
        ' of work as the appointment.
        view.Appointment = uow.GetObjectByKey(Of Appointments)(apptGuid)
        view.AppointmentReminder = uow.GetObjectByKey(Of AppointmentReminder)(apptGuid)
        Return view
    End Function

    <Fact>
    Public Sub EmailReminderIsSentOnceUnlessTheUserOverrides()
        Dim apptGuid = MessagingSmsTests.ArrangeAppointment()
        MessagingEmailTests.WithWeb(18613,
            Sub()
                Dim sink = SmtpSink(18614)
                Dim view = ReminderView(apptGuid, Settings(18614))
                Dim presenter As New AppointmentRemindersPresenter(view)
                ' The first send returns True, reaches the capture with the client's greeting and
                ' subject, and saves the email-sent flag on the reminder.
                Assert.True(presenter.SendAppointmentEmail(view.MPS))
                Dim mail = Received(sink)
                Assert.Contains("RCPT TO:<ann@example.com>", mail)
                Assert.Contains("Subject: Your visit", mail)
                Assert.Contains("Dear Ann", mail)
                Assert.True(NewUow().GetObjectByKey(Of AppointmentReminder)(apptGuid).AppointmentEmailReminderSent)

                ' The same presenter is reused after the flag was saved, so this checks that a
                ' sent reminder is not sent again when the override answers False.
                view.SendEmailOverride().Returns(False)
                Assert.False(presenter.SendAppointmentEmail(view.MPS))   ' nothing listens any more: a send would throw
            End Sub)
    End Sub

    <Fact>
    Public Sub PhoneReminderIsRecordedAsDone()
        Dim apptGuid = MessagingSmsTests.ArrangeAppointment()
        Dim view = ReminderView(apptGuid, New MPSettings())
        ' Only the phone flag is set, not the SMS flag, both in the database and on the reminder
        ' object the view holds.
        Call New AppointmentRemindersPresenter(view).SendAppointmentPhone()
        Dim saved = NewUow().GetObjectByKey(Of AppointmentReminder)(apptGuid)
        Assert.True(saved.AppointmentPhoneReminderSent AndAlso Not saved.AppointmentSMSReminderSent)
        Assert.True(view.AppointmentReminder.AppointmentPhoneReminderSent)
    End Sub

    <Fact>
    Public Sub SentSmsAreListedByAppointmentOrSendingDayAndTheirEditsSaved()
        Dim day = MessagingSmsTests.Day
        Dim uow = NewUow()
        ' Key 3 is used as the SMS contact type and key 2 as the email type, as the variable names
        ' show; the email contact must appear in neither list.
        Dim sms = uow.GetObjectByKey(Of ContactTypes)(3), email = uow.GetObjectByKey(Of ContactTypes)(2)
        Dim sentToday As New Contacts(uow) With {.ContactTypes = sms, .ContactDate = day, .ReminderAppointmentDate = day.AddDays(1)}
        Dim forToday As New Contacts(uow) With {.ContactTypes = sms, .ContactDate = day.AddDays(-1), .ReminderAppointmentDate = day}
        Dim mailed As New Contacts(uow) With {.ContactTypes = email, .ContactDate = day, .ReminderAppointmentDate = day}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IAppointmentsReminders)()
        Dim presenter As New AppointmentRemindersPresenter(view) With {.AppointmentDate = day}

        ' Mode 0 matches the reminder's appointment date against AppointmentDate, giving forToday;
        ' mode 1 matches the date the contact was made, giving sentToday.
        presenter.GetSMSMessages(0)
        Assert.Equal({forToday.ContactGUID}, view.SMSMessageList.Select(Function(c) c.ContactGUID))
        presenter.GetSMSMessages(1)
        Assert.Equal({sentToday.ContactGUID}, view.SMSMessageList.Select(Function(c) c.ContactGUID))
        ' The edit goes through the listed object, and UpdateContacts saves it.
        view.SMSMessageList(0).SMSResult = SMSResultCode.Delivered
        presenter.UpdateContacts()
        Assert.Equal(SMSResultCode.Delivered, NewUow().GetObjectByKey(Of Contacts)(sentToday.ContactGUID).SMSResult)
    End Sub

    <Fact>
    Public Sub LowMessageMediaCreditIsWarnedOnlyWhenTheWarningIsOn()
        ' The credit record is committed and its unit of work disposed before the presenter reads
        ' credits.
        Using uow = NewUow()
            Dim tenCredits As New SMSCreditCodes(uow) With {.CreditCode = "AAAAAAAAAAAAAAHCTMXXAAAAAAA"}
            uow.CommitChanges()
        End Using
        Dim presenter As New AppointmentRemindersPresenter(Substitute.For(Of IAppointmentsReminders)())
        Dim mps As New MPSettings With {.SMSProvider = "MessageMedia", .MessageMediaCreditWarning = False, .MessageMediaCreditWarningCredits = 20}
        Using boxes As New MessageBoxes(DialogResult.OK)
            ' The threshold of 20 is above the credit shown, yet nothing is shown while the
            ' warning is off; switching it on gives exactly one message.
            presenter.CheckCreditWarning(mps)
            Assert.Empty(boxes.Texts)
            mps.MessageMediaCreditWarning = True
            presenter.CheckCreditWarning(mps)
            Assert.Contains("You have 10 Jallevio SMS credits remaining.", Assert.Single(boxes.Texts))
        End Using
    End Sub

End Class
