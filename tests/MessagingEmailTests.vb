Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports vellaLix.Data

Public Class MessagingEmailTests
    Inherits DatabaseTest

    ''' <summary>The reminders view on the day's one appointment row.</summary>
    Private Shared Function ReminderView(mps As MPSettings) As IReminders
        Dim view = Substitute.For(Of IReminders)()
        view.MPS.Returns(mps)
        Dim list As DataTable = Nothing
        ' Arg.Do keeps the table the presenter assigns, so its first row can be returned as the
        ' selected row.
        view.AppointmentList = Arg.Do(Of DataTable)(Sub(t) list = t)
        ' Hal's appointment on Day is not listed for user 5, so row 0 is Ann's.
        Dim presenter As New ReminderPresenter(view) With {.AppointmentDate = MessagingSmsTests.Day}
        presenter.GetAppointments()
        view.SelectedRow.Returns(list.Rows(0))
        Return view
    End Function

    ''' <summary>Runs body with web requests going through a local proxy (the gateway stand-in answers any request), as uEmail.CheckInternet needs a reachable web.</summary>
    Friend Shared Sub WithWeb(port As Integer, body As System.Action)
        Using web As New SmsGatewayStandIn(port)
            web.Start()
            ' The current default proxy is kept and restored in Finally, so a failure inside body
            ' does not leave later tests routed through this port.
            Dim direct = WebRequest.DefaultWebProxy
            WebRequest.DefaultWebProxy = New WebProxy(web.Address)
            Try
                body()
            Finally
                WebRequest.DefaultWebProxy = direct
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EmailReminderIsSentBySmtpAuditedAndLogged()
        Dim apptGuid = MessagingSmsTests.ArrangeAppointment()
        WithWeb(18433,
            Sub()
                ' The SMTP sink listens on 18434, and Settings(18434) points the mail settings at
                ' it. The web proxy uses a different port, 18433.
                Dim received = SmtpSink(18434)
                Dim view = ReminderView(Settings(18434))
                Assert.True(New ReminderPresenter(view).SendAppointmentEmail(view.MPS))

                ' The wait is limited to ten seconds. On timeout, the text "nothing received"
                ' makes the Contains checks below fail instead of the test hanging.
                Dim message = If(received.Wait(10000), received.Result, "nothing received")
                Assert.Contains("To: ann@example.com", message)
                Assert.Contains("Subject: Your visit", message)
                ' The body is the e-mail template "Dear [ClientFirstName]" with Ann's name filled
                ' in, and the subject comes from the template's subject line.
                Assert.Contains("Dear Ann", message)
                Using uow = NewUow()
                    Dim audit = Assert.Single(New XPCollection(Of Audit)(uow))
                    ' Sending writes one EMAIL:SENT audit row against Ann, one type 2 contact
                    ' holding the body, and sets the appointment's e-mail-sent flag.
                    Assert.Equal({"EMAIL:SENT", "Ann"}, {audit.RecordKey, audit.Client.FirstName})
                    Dim contact = Assert.Single(New XPCollection(Of Contacts)(uow))
                    Assert.Equal({"2", "Dear Ann"}, {CStr(contact.ContactTypes.ContactTypeID), contact.MessageDetail})
                    Assert.True(uow.GetObjectByKey(Of AppointmentReminder)(apptGuid).AppointmentEmailReminderSent)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub EmailReminderStopsOnIncompleteSettingsAndAuditsAFailedSend()
        Dim apptGuid = MessagingSmsTests.ArrangeAppointment()
        WithWeb(18435,
            Sub()
                Dim mps = Settings(18436)   ' nothing listens there
                ' An empty server name makes the send stop with the settings message before
                ' anything is audited.
                mps.SMTPServer = ""
                Dim view = ReminderView(mps)
                Using boxes As New MessageBoxes(DialogResult.OK)
                    Assert.False(New ReminderPresenter(view).SendAppointmentEmail(mps))
                    Assert.Contains("Email settings incomplete", Assert.Single(boxes.Texts))
                End Using
                Assert.Empty(New XPCollection(Of Audit)(NewUow()))

                ' With a server set but nothing listening on 18436, the send throws.
                mps.SMTPServer = "127.0.0.1"
                Assert.ThrowsAny(Of Exception)(Function() New ReminderPresenter(view).SendAppointmentEmail(mps))
                Using uow = NewUow()
                    ' Both EMAIL:SENT and EMAIL:EXCEPTION rows are written, and the keys are
                    ' sorted because their order is not asserted. No contact is logged and the
                    ' flag stays false.
                    Assert.Equal({"EMAIL:EXCEPTION", "EMAIL:SENT"}, New XPCollection(Of Audit)(uow).Select(Function(a) a.RecordKey).OrderBy(Function(k) k))
                    Assert.Empty(New XPCollection(Of Contacts)(uow))
                    Assert.False(uow.GetObjectByKey(Of AppointmentReminder)(apptGuid).AppointmentEmailReminderSent)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub SmsReminderWithEmailReplyGoesThroughSmsGlobalsEmailGateway()
        Dim apptGuid = MessagingSmsTests.ArrangeAppointment()
        MessagingSmsTests.WithGateway("SMSGlobalAddress", 18437,
            Sub(gw)
                Dim received = SmtpSink(18438)
                Dim view = ReminderView(Settings(18438))
                ' Reply option 1 with SMSGlobal sends the SMS as an e-mail through the SMTP
                ' settings rather than through the gateway's HTTP interface.
                Dim sms = MessagingSmsTests.Helper(ApplicationEnums.SMSProvider.SMSGlobal, replyOption:=1)
                view.SMSHelper.Returns(sms)
                Assert.True(New ReminderPresenter(view).SendAppointmentSMS(view.MPS))

                Dim message = If(received.Wait(10000), received.Result, "nothing received")
                ' The recipient is the international mobile number at SMSGlobal's e-mail domain.
                ' The subject is Email2SMS and the body is the SMS text.
                Assert.Contains("To: 61400111222@email.smsglobal.com", message)
                Assert.Contains("Subject: Email2SMS", message)
                Assert.Contains("Hi Ann, see you at 09:00 AM", message)
                ' No HTTP message reaches the gateway.
                Assert.Empty(gw.Messages)
                Using uow = NewUow()
                    Dim contact = Assert.Single(New XPCollection(Of Contacts)(uow))
                    ' The contact is logged as type 3, the SMS type, even though the audit row is
                    ' EMAIL:SENT.
                    Assert.Equal({"3", "Hi Ann, see you at 09:00 AM"}, {CStr(contact.ContactTypes.ContactTypeID), contact.MessageDetail})
                    Assert.Equal("EMAIL:SENT", Assert.Single(New XPCollection(Of Audit)(uow)).RecordKey)
                    Assert.True(uow.GetObjectByKey(Of AppointmentReminder)(apptGuid).AppointmentSMSReminderSent)
                End Using
            End Sub)
    End Sub

End Class
