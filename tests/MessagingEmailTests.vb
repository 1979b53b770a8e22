Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports vellaLix.Data

Public Class MessagingEmailTests
    Inherits DatabaseTest

    ''' <summary>A one-message SMTP sink on 127.0.0.1: answers a client's commands and keeps the DATA it receives.</summary>
    Private Shared Function SmtpSink(port As Integer) As Threading.Tasks.Task(Of String)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Return Threading.Tasks.Task.Run(
            Function()
                Using client = listener.AcceptTcpClient(), stream = client.GetStream(), reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                    listener.Stop()
                    writer.WriteLine("220 sink")
                    Dim data As New List(Of String)
                    Do
                        Dim line = reader.ReadLine()
                        If line Is Nothing OrElse line.StartsWith("QUIT") Then Return String.Join(vbLf, data)
                        If line.StartsWith("DATA") Then
                            writer.WriteLine("354 go on")
                            line = reader.ReadLine()
                            While line <> "."
                                data.Add(line)
                                line = reader.ReadLine()
                            End While
                        End If
                        writer.WriteLine("250 ok")
                    Loop
                End Using
            End Function)
    End Function

    Private Shared Function Settings(port As Integer) As MPSettings
        Return New MPSettings With {.SMTPServer = "127.0.0.1", .SMTPPort = port, .SMTPUseSSL = False, .SMTPUsername = "", .SMTPTimeout = 10,
                                    .UserEmailAddress = "desk@clinic.example", .PracticeName = "Lee Clinic", .DefaultDateFormat = "dd/MM/yyyy"}
    End Function

    ''' <summary>The reminders view on the day's one appointment row.</summary>
    Private Shared Function ReminderView(mps As MPSettings) As IReminders
        Dim view = Substitute.For(Of IReminders)()
        view.MPS.Returns(mps)
        Dim list As DataTable = Nothing
        view.AppointmentList = Arg.Do(Of DataTable)(Sub(t) list = t)
        Dim presenter As New ReminderPresenter(view) With {.AppointmentDate = MessagingSmsTests.Day}
        presenter.GetAppointments()
        view.SelectedRow.Returns(list.Rows(0))
        Return view
    End Function

    ''' <summary>Runs body with web requests going through a local proxy (the gateway stand-in answers any request), as uEmail.CheckInternet needs a reachable web.</summary>
    Private Shared Sub WithWeb(port As Integer, body As System.Action)
        Using web As New SmsGatewayStandIn(port)
            web.Start()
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
                Dim received = SmtpSink(18434)
                Dim view = ReminderView(Settings(18434))
                Assert.True(New ReminderPresenter(view).SendAppointmentEmail(view.MPS))

                Dim message = If(received.Wait(10000), received.Result, "nothing received")
                Assert.Contains("To: ann@example.com", message)
                Assert.Contains("Subject: Your visit", message)
                Assert.Contains("Dear Ann", message)
                Using uow = NewUow()
                    Dim audit = Assert.Single(New XPCollection(Of Audit)(uow))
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
                mps.SMTPServer = ""
                Dim view = ReminderView(mps)
                Using boxes As New MessageBoxes(DialogResult.OK)
                    Assert.False(New ReminderPresenter(view).SendAppointmentEmail(mps))
                    Assert.Contains("Email settings incomplete", Assert.Single(boxes.Texts))
                End Using
                Assert.Empty(New XPCollection(Of Audit)(NewUow()))

                mps.SMTPServer = "127.0.0.1"
                Assert.ThrowsAny(Of Exception)(Function() New ReminderPresenter(view).SendAppointmentEmail(mps))
                Using uow = NewUow()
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
                Dim sms = MessagingSmsTests.Helper(ApplicationEnums.SMSProvider.SMSGlobal, replyOption:=1)
                view.SMSHelper.Returns(sms)
                Assert.True(New ReminderPresenter(view).SendAppointmentSMS(view.MPS))

                Dim message = If(received.Wait(10000), received.Result, "nothing received")
                Assert.Contains("To: 61400111222@email.smsglobal.com", message)
                Assert.Contains("Subject: Email2SMS", message)
                Assert.Contains("Hi Ann, see you at 09:00 AM", message)
                Assert.Empty(gw.Messages)
                Using uow = NewUow()
                    Dim contact = Assert.Single(New XPCollection(Of Contacts)(uow))
                    Assert.Equal({"3", "Hi Ann, see you at 09:00 AM"}, {CStr(contact.ContactTypes.ContactTypeID), contact.MessageDetail})
                    Assert.Equal("EMAIL:SENT", Assert.Single(New XPCollection(Of Audit)(uow)).RecordKey)
                    Assert.True(uow.GetObjectByKey(Of AppointmentReminder)(apptGuid).AppointmentSMSReminderSent)
                End Using
            End Sub)
    End Sub

End Class
