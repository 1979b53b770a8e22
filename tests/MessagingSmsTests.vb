Imports System.Windows.Forms
Imports vellaLix.Data

Public Class MessagingSmsTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Shared with MessagingEmailTests, where both the arranged appointments and
    ''' ReminderPresenter.AppointmentDate use this day.
    ''' </summary>
    Friend Shared ReadOnly Day As New Date(2024, 5, 6)

    ''' <summary>User 5 logged in, client Ann Lee (mobile 0400 111 222) visible to it, e-mail ann@example.com, her appointment with user 5 wanting an SMS and an e-mail reminder, one of client Hal (not visible to user 5), and reminder templates.</summary>
    Friend Shared Function ArrangeAppointment() As Guid
        ' Country code 61 turns "0400 111 222" into "61400111222": the spaces are dropped and the
        ' leading 0 is replaced by 61.
        MPLicense.Config.SetRegistryValue("UserID", "5")
        MPLicense.Config.setDBOptionValue("CountryCode", "61")
        Using uow = NewUow()
            Dim user As New Users(uow) With {.UserID = 5, .UserFirstName = "Sam", .UserLastName = "Ray"}
            Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee"}
            Dim email As New vellaLix.Data.Email(uow) With {.Client = ann, .EmailAddress = "ann@example.com", .PrimaryEmail = True}
            ' ClientAccess grants user 5 access to Ann. Hal has no such row, which keeps his
            ' appointment off user 5's lists.
            Dim access As New ClientAccess(uow) With {.Client = ann, .User = user, .Demographics = 1}
            Dim mobile As New Phone(uow) With {.Client = ann, .PhoneNo = "0400 111 222", .PrimaryPhone = True,
                .PhoneType = New PhoneType(uow) With {.PhoneType_ = "Mobile", .IsMobilePhoneType = True}}
            ' A start time nine hours after midnight on Day is what [Time] renders as 09:00 AM.
            Dim appt As New Appointments(uow) With {.Client = ann, .AppointmentDate = Day, .AppointmentStartTime = Day.AddHours(9), .PractitionerID = 5}
            Dim hidden As New Appointments(uow) With {.Client = New Client(uow) With {.FirstName = "Hal"}, .AppointmentDate = Day, .PractitionerID = 5}
            ' The appointments are committed first, and the reminder rows then refer to them by
            ' AppointmentGUID.
            uow.CommitChanges()
            Dim reminder As New AppointmentReminder(uow) With {.AppointmentGUID = appt.AppointmentGUID, .AppointmentSMSReminder = True, .AppointmentEmailReminder = True}
            Dim notListed As New AppointmentReminder(uow) With {.AppointmentGUID = hidden.AppointmentGUID, .AppointmentSMSReminder = True}
            ' Contact type 3 is the SMS template and type 2 the e-mail template, each marked as
            ' the default.
            Dim sms As New Templates(uow) With {.ContactTypeID = 3, .DefaultTemplate = True, .TemplateText = "Hi [ClientFirstName], see you at [Time]"}
            Dim mail As New Templates(uow) With {.ContactTypeID = 2, .DefaultTemplate = True, .TemplateText = "Dear [ClientFirstName]", .MessageSubjectLine = "Your visit"}
            ' The placeholders are registered as template variables, and both are filled in the
            ' texts that are sent.
            Dim first As New TemplateVariables(uow) With {.TemplateVariable = "[ClientFirstName]"}
            Dim time As New TemplateVariables(uow) With {.TemplateVariable = "[Time]"}
            uow.CommitChanges()
            Return appt.AppointmentGUID
        End Using
    End Function

    ''' <summary>
    ''' The helper reports its details as entered and supplies username clinic, country 61, a reply
    ''' option defaulting to -1, and the chosen provider.
    ''' </summary>
    Friend Shared Function Helper(provider As ApplicationEnums.SMSProvider, Optional replyOption As Integer = -1) As ISMSHelper
        Dim sms = Substitute.For(Of ISMSHelper)()
        sms.SMSDetailsEntered().Returns(True)
        sms.SMSUsername.Returns("clinic")
        sms.SMSPassword.Returns("secret")
        sms.CountryID = "61"
        sms.ReplyOption = replyOption
        sms.Provider = provider
        Return sms
    End Function

    ''' <summary>The appointment screen's reminder view on the arranged appointment, sending through provider.</summary>
    Private Shared Function AppointmentView(provider As ApplicationEnums.SMSProvider, apptGuid As Guid) As IAppointmentsReminders
        Dim sms = Helper(provider), view = Substitute.For(Of IAppointmentsReminders)()
        view.SMSHelper.Returns(sms)
        view.MPS.Returns(New MPSettings With {.DefaultDateFormat = "dd/MM/yyyy"})
        ' This unit of work is not disposed, so the appointment and reminder stay loaded while the
        ' presenter uses them.
        Dim uow = NewUow()
        view.Appointment = uow.GetObjectByKey(Of Appointments)(apptGuid)
        ' The reminder is fetched using the appointment's GUID as its key.
        view.AppointmentReminder = uow.GetObjectByKey(Of AppointmentReminder)(apptGuid)
        Return view
    End Function

    ''' <summary>Runs body with the SMS gateway stand-in started and the setting (SMSGlobalAddress or SMSCentralAddress) pointing at it.</summary>
    Friend Shared Sub WithGateway(setting As String, port As Integer, body As Action(Of SmsGatewayStandIn))
        Using gw As New SmsGatewayStandIn(port)
            gw.Start()
            ' Setting the address in the registry sends the provider's requests to the gateway.
            ' Finally clears it even if body fails.
            MPLicense.Config.SetRegistryValue(setting, gw.Address)
            Try
                body(gw)
            Finally
                MPLicense.Config.SetRegistryValue(setting, "")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SmsReminderThroughSmsGlobalIsSentLoggedAndItsDeliveryRead()
        Dim apptGuid = ArrangeAppointment()
        WithGateway("SMSGlobalAddress", 18431,
            Sub(gw)
                Dim sms = Helper(ApplicationEnums.SMSProvider.SMSGlobal)
                Dim view = Substitute.For(Of IReminders)()
                view.SMSHelper.Returns(sms)
                view.MPS.Returns(New MPSettings With {.DefaultDateFormat = "dd/MM/yyyy"})
                Dim list As DataTable = Nothing
                ' Arg.Do captures the table that GetAppointments assigns to AppointmentList.
                view.AppointmentList = Arg.Do(Of DataTable)(Sub(t) list = t)
                Dim presenter As New ReminderPresenter(view) With {.AppointmentDate = Day}
                presenter.GetAppointments()
                view.SelectedRow.Returns(list.Rows.Cast(Of DataRow).Single())   ' Hal's is not listed

                Assert.True(presenter.SendAppointmentSMS(view.MPS))

                Dim sent = Assert.Single(gw.Messages)
                ' The recipient is the international form of Ann's mobile number, and the text is
                ' the SMS template filled with her name and 09:00 AM.
                Assert.Equal({"61400111222", "Hi Ann, see you at 09:00 AM"}, {sent.To, sent.Text})
                Using uow = NewUow()
                    Dim contact = Assert.Single(New XPCollection(Of Contacts)(uow))
                    ' The contact keeps the gateway's message ID and the provider name, and
                    ' AutoReminderHistory records the number the message went to.
                    Assert.Equal({sent.MessageId, "SMSGlobal"}, {contact.SMSMsgID, contact.SMSProvider})
                    Assert.Equal("61400111222", Assert.Single(New XPCollection(Of AutoReminderHistory)(uow)).SentTo)
                    Assert.True(uow.GetObjectByKey(Of AppointmentReminder)(apptGuid).AppointmentSMSReminderSent)
                End Using

                ' the day's sent list, and the delivery status the gateway reports
                Dim messages As XPCollection(Of Contacts) = Nothing
                ' GetSMSMessages(0) assigns the day's sent messages to SMSMessageList, which is
                ' captured here for the message ID.
                view.SMSMessageList = Arg.Do(Of XPCollection(Of Contacts))(Sub(c) messages = c)
                presenter.GetSMSMessages(0)
                ' The gateway now reports DELIVRD, which CheckSMSResultCode maps to Delivered.
                sent.Status = "DELIVRD"
                Assert.Equal(SMSResultCode.Delivered, presenter.CheckSMSResultCode(messages.Cast(Of Contacts).Single().SMSMsgID))
            End Sub)
    End Sub

    <Fact>
    Public Sub AppointmentSmsThroughSmsCentralIsSentLoggedAndRefusedWithoutCredit()
        Dim apptGuid = ArrangeAppointment()
        WithGateway("SMSCentralAddress", 18432,
            Sub(gw)
                Dim view = AppointmentView(ApplicationEnums.SMSProvider.SMSCentral, apptGuid)
                Dim presenter As New AppointmentRemindersPresenter(view)

                Assert.True(presenter.SendAppointmentSMS(view.MPS, ApplicationEnums.ReminderType.ReminderSMS))

                Dim sent = Assert.Single(gw.Messages)
                ' The reference joins the SMS username and the message ID with a pipe.
                Assert.Equal({"61400111222", "Hi Ann, see you at 09:00 AM", "clinic|" & sent.MessageId}, {sent.To, sent.Text, sent.Reference})
                Using check = NewUow()
                    Assert.Equal(sent.MessageId, Assert.Single(New XPCollection(Of Contacts)(check)).SMSMsgID)
                    Dim history = Assert.Single(New XPCollection(Of AutoReminderHistory)(check))
                    ' The history's session ID is the gateway's message ID parsed as a GUID, and
                    ' its client is the appointment's client.
                    Assert.Equal(New Guid(sent.MessageId), history.InternalSessionID)
                    Assert.Equal(view.Appointment.Client.ClientGUID, history.ClientGUID)
                    Assert.True(check.GetObjectByKey(Of AppointmentReminder)(apptGuid).AppointmentSMSReminderSent)
                End Using
                sent.Status = "DELIVRD"
                ' DELIVRD maps to Delivered, while REJECTD falls through to NotProcessed.
                Assert.Equal(SMSResultCode.Delivered, presenter.CheckSMSResultCode(sent.MessageId))
                sent.Status = "REJECTD"   ' a status SMSCentral's five words do not cover
                Assert.Equal(SMSResultCode.NotProcessed, presenter.CheckSMSResultCode(sent.MessageId))

                ' no credit left: the presenter refuses before sending, and a refused send is not logged
                gw.Credits = 0
                ' With Credits at 0, the presenter throws instead of sending.
                Assert.Throws(Of ApplicationException)(Function() presenter.SendAppointmentSMS(view.MPS, ApplicationEnums.ReminderType.ReminderSMS))
                ' Called directly, uSMS.SendMessage returns text starting with ERR rather than
                ' throwing. Neither attempt adds a gateway message or a contact.
                Assert.StartsWith("ERR", New uSMS(view.SMSHelper).SendMessage("Again", "0400111222", "", view.Appointment.Client.ClientGUID, apptGuid))
                Assert.Single(gw.Messages)
                Assert.Equal(1, New XPCollection(Of Contacts)(NewUow()).Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub FailedSmsGlobalSendIsReportedAndNeitherFlaggedNorLogged()
        Dim apptGuid = ArrangeAppointment()
        WithGateway("SMSGlobalAddress", 18433,
            Sub(gw)
                ' FailSends makes the gateway reject every send.
                gw.FailSends = True
                Dim view = AppointmentView(ApplicationEnums.SMSProvider.SMSGlobal, apptGuid)
                Dim ex = Assert.Throws(Of ApplicationException)(Function() New AppointmentRemindersPresenter(view).SendAppointmentSMS(view.MPS, ApplicationEnums.ReminderType.ReminderSMS))
                ' The exception message names the client by first and last name.
                Assert.StartsWith("Error sending Reminder to Ann Lee.", ex.Message)
                Using check = NewUow()
                    Assert.Empty(New XPCollection(Of Contacts)(check))
                    Assert.False(check.GetObjectByKey(Of AppointmentReminder)(apptGuid).AppointmentSMSReminderSent)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub MessageMediaSendsLogsCountsCreditsAndReportsDelivery()
        Dim apptGuid = ArrangeAppointment()
        ' The MessageMedia client keeps its messages in a shared static list, which is cleared so
        ' that Single sees only this test's send.
        MessageMedia.Api.MessageMediaSoapClient.Messages.Clear()
        Using uow = NewUow()
            ' Credit is held as a code row, and the warning below counts what is left of it after
            ' the send.
            Dim tenCredits As New SMSCreditCodes(uow) With {.CreditCode = "AAAAAAAAAAAAAAHCTMXXAAAAAAA"}
            uow.CommitChanges()
        End Using
        Dim sender As New uSMS(Helper(ApplicationEnums.SMSProvider.MessageMedia))
        Dim ann = NewUow().FindObject(Of Client)(CriteriaOperator.Parse("FirstName = 'Ann'")).ClientGUID
        ' GetMobilePhone gives Ann's number in international form, and SendMessage returns the ID
        ' that is stored as the contact's SMSMsgID.
        Dim id = sender.SendMessage("Hello", sender.GetMobilePhone(ann), "Clinic", ann, apptGuid)

        Dim sent = Assert.Single(MessageMedia.Api.MessageMediaSoapClient.Messages)
        Assert.Equal("61400111222", sent.ToNumber)
        Dim contact = Assert.Single(New XPCollection(Of Contacts)(NewUow()))
        ' The contact holds both the returned ID and MessageMedia's own message ID.
        Assert.Equal({id, CStr(sent.MessageId)}, {contact.SMSMsgID, CStr(contact.MessageMediaId)})
        ' With warnings on at 20 credits, the 9 credits remaining are below the threshold, so a
        ' box is shown.
        Dim lowAt20 As New MPSettings With {.SMSProvider = "MessageMedia", .MessageMediaCreditWarning = True, .MessageMediaCreditWarningCredits = 20}
        Using boxes As New MessageBoxes(DialogResult.OK)   ' ten credits bought, one used
            Call New ReminderPresenter(Substitute.For(Of IReminders)()).CheckCreditWarning(lowAt20)
            Assert.Contains("You have 9 Bp SMS credits remaining.", Assert.Single(boxes.Texts))
        End Using

        Assert.Equal(SMSResultCode.Sent, sender.GetMsgResult(id))   ' waiting: confirmed, so it is reported once
        Assert.Equal(1, CInt(sender.GetMsgResult(id)))   ' no open report
        sent.Status = MessageMedia.Api.DeliveryStatusType.delivered
        Assert.Equal(SMSResultCode.Delivered, sender.GetMsgResult(id))
        sent.Status = MessageMedia.Api.DeliveryStatusType.failed
        ' A failed delivery is asserted as the raw code 7.
        Assert.Equal(7, CInt(sender.GetMsgResult(id)))
    End Sub

    <Fact>
    Public Sub SmsCentralTakesCredentialsAndNumbersAsTypedAndReportsAnUnreachableGateway()
        ArrangeAppointment()
        Dim sms = Helper(ApplicationEnums.SMSProvider.SMSCentral)
        ' The password contains & and #, which have to be escaped in a URL query or a form body.
        sms.SMSPassword.Returns("Tom&Jerry#1")
        WithGateway("SMSCentralAddress", 18471,
            Sub(gw)
                ' The gateway is given the same credentials to expect as the helper supplies.
                gw.Username = "clinic"
                gw.Password = "Tom&Jerry#1"
                Dim central As New SMSInfoSMSCentral(New uSMS(sms))
                Assert.Equal("100", central.QueryBalance())
                ' "+61 400 111 222" arrives as 61400111222, with the plus sign and spaces removed.
                ' The sender "+61299990000" is passed through as given.
                Dim id = central.SendMsg("Hi", "+61 400 111 222", "+61299990000")
                Dim sent = Assert.Single(gw.Messages)
                Assert.Equal({id, "61400111222", "+61299990000"}, {sent.MessageId, sent.To, sent.From})
            End Sub)
        ' Nothing listens on port 18472, so SendMsg surfaces a WebException.
        MPLicense.Config.SetRegistryValue("SMSCentralAddress", "http://127.0.0.1:18472")   ' nothing listens there
        Try
            Assert.Throws(Of System.Net.WebException)(Function() New SMSInfoSMSCentral(New uSMS(sms)).SendMsg("Hi", "0400111222", "Clinic"))
        Finally
            MPLicense.Config.SetRegistryValue("SMSCentralAddress", "")
        End Try
    End Sub

    <Fact>
    Public Sub SmsGlobalTakesCredentialsAsTypedAndFreesEachConnection()
        ArrangeAppointment()
        Dim sms = Helper(ApplicationEnums.SMSProvider.SMSGlobal)
        sms.SMSPassword.Returns("Tom&Jerry#1")
        WithGateway("SMSGlobalAddress", 18473,
            Sub(gw)
                gw.Username = "clinic"
                gw.Password = "Tom&Jerry#1"
                ' With two connections allowed per host, the third of the three balance requests
                ' would wait for a free connection if earlier responses were left open.
                System.Net.ServicePointManager.FindServicePoint(New Uri(gw.Address)).ConnectionLimit = 2   ' the default
                Dim sender As New uSMS(sms)
                For i = 1 To 3
                    Assert.Equal("100", sender.GetSMSBalance())
                Next
                ' Passing empty GUIDs sends without a client or an appointment.
                Dim id = sender.SendMessage("Hi", "0400111222", "+61299990000", Guid.Empty, Guid.Empty)
                Dim sent = Assert.Single(gw.Messages)
                Assert.Equal({id, "+61299990000"}, {sent.MessageId, sent.From})
                ' Straight after sending, the SMSGlobal result is Accepted.
                Assert.Equal(SMSResultCode.Accepted, sender.GetMsgResult(id))
            End Sub)
    End Sub

    <Fact>
    Public Sub MobileIsFoundPastAPhoneWithoutATypeAndHistoryNamesTheClientPassed()
        Dim apptGuid = ArrangeAppointment()
        MessageMedia.Api.MessageMediaSoapClient.Messages.Clear()
        Dim bob As Client
        Using uow = NewUow()
            bob = New Client(uow) With {.FirstName = "Bob", .LastName = "Lee"}
            ' The home phone is primary and has no PhoneType, so the search has to get past it to
            ' reach the mobile.
            Dim home As New Phone(uow) With {.Client = bob, .PhoneNo = "02 9999 0000", .PrimaryPhone = True}   ' no type
            Dim mobile As New Phone(uow) With {.Client = bob, .PhoneNo = "0411 222 333",
                .PhoneType = uow.FindObject(Of PhoneType)(CriteriaOperator.Parse("IsMobilePhoneType = True"))}
            uow.CommitChanges()
        End Using
        Dim sender As New uSMS(Helper(ApplicationEnums.SMSProvider.MessageMedia))
        Assert.Equal("61411222333", sender.GetMobilePhone(bob.ClientGUID))
        ' GetMobilePhones lists local numbers with spaces removed, unlike the international form
        ' that GetMobilePhone returns.
        Assert.Equal({"0411222333"}, sender.GetMobilePhones(bob.ClientGUID).Cast(Of String))
        Dim ann = NewUow().GetObjectByKey(Of Appointments)(apptGuid).Client.ClientGUID
        sender.GetMobilePhones(ann)
        ' Looking up a client's phones records that client on the sender.
        Assert.Equal(ann, sender.ClientGUID)

        Dim annSender As New uSMS(Helper(ApplicationEnums.SMSProvider.MessageMedia))   ' no look-up first
        ' A sender that never looked up phones takes the client from the ClientGUID argument of
        ' SendMessage.
        annSender.SendMessage("Hello", "0400111222", "Clinic", ann, apptGuid)
        Assert.Equal(ann, Assert.Single(New XPCollection(Of AutoReminderHistory)(NewUow())).ClientGUID)
    End Sub

    <Fact>
    Public Sub MessageMediaDeliveryIsStillReadAfterAHundredDeliveredMessages()
        ArrangeAppointment()
        MessageMedia.Api.MessageMediaSoapClient.Messages.Clear()
        Dim sender As New uSMS(Helper(ApplicationEnums.SMSProvider.MessageMedia))
        ' 101 sends, each marked delivered and read straight away, take the count past the
        ' hundredth message.
        For i = 1 To 101
            Dim id = sender.SendMessage("Hello", "0400111222", "Clinic", Guid.Empty, Guid.Empty)
            MessageMedia.Api.MessageMediaSoapClient.Messages.Last().Status = MessageMedia.Api.DeliveryStatusType.delivered
            Assert.Equal(SMSResultCode.Delivered, sender.GetMsgResult(id))
        Next
    End Sub

    <Fact>
    Public Sub ConfirmationSmsKeepsThePractitionersSavedReminderTemplate()
        Dim apptGuid = ArrangeAppointment()
        Dim own As Integer
        Using uow = NewUow()
            ' Sam's own SMS template has no default flag. Its ID is saved as user 5's
            ' UserSMSTemplate.
            Dim mine As New Templates(uow) With {.ContactTypeID = 3, .TemplateText = "Sam's reminder"}
            ' Contact type 6 is the default confirmation template.
            Dim confirm As New Templates(uow) With {.ContactTypeID = 6, .DefaultTemplate = True, .TemplateText = "Confirmed for [Time]"}
            uow.CommitChanges()
            own = mine.TemplateID
            uow.GetObjectByKey(Of Users)(5).UserSMSTemplate = own
            uow.CommitChanges()
        End Using
        WithGateway("SMSCentralAddress", 18474,
            Sub(gw)
                Dim view = AppointmentView(ApplicationEnums.SMSProvider.SMSCentral, apptGuid)
                Assert.True(New AppointmentRemindersPresenter(view).SendAppointmentSMS(view.MPS, ApplicationEnums.ReminderType.ConfirmationSMS))
                ' The confirmation uses the type 6 template with [Time] filled in, not Sam's
                ' reminder text.
                Assert.Equal("Confirmed for 09:00 AM", Assert.Single(gw.Messages).Text)
            End Sub)
        ' Sending a confirmation leaves the user's saved reminder template unchanged.
        Assert.Equal(own, NewUow().GetObjectByKey(Of Users)(5).UserSMSTemplate)
    End Sub

End Class
