Imports vellaLix.Data

Public Class ClientsPresenterTests
    Inherits DatabaseTest

    ''' <summary>A client of user 5 with the given access levels (no row when demographics is -1).</summary>
    Private Shared Function Arrange(uow As UnitOfWork, demographics As Integer, history As Integer, documents As Integer) As Client
        Dim user = LogIn(uow, 5)
        ' CancellationQty 2 is later expected to be pushed to the view.
        Dim client As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee", .ClientEntryTypeID = 1, .CancellationQty = 2}
        If demographics >= 0 Then
            ' Every row made here also has Consultations 2 and PrimaryPractitioner set.
            Dim access As New ClientAccess(uow) With {.Client = client, .User = user, .Demographics = demographics, .History = history,
                                                       .Documents = documents, .Consultations = 2, .PrimaryPractitioner = True}
        End If
        uow.CommitChanges()
        Return client
    End Function

    <Fact>
    Public Sub OpenedClientShowsItsRecordsAndSavesEdits()
        Dim uow = NewUow()
        Dim c = Arrange(uow, 2, 1, 3)
        Dim mobile As New PhoneType(uow) With {.PhoneType_ = "Mobile"}
        Dim phone As New Phone(uow) With {.Client = c, .PhoneNo = "0400", .PhoneType = mobile}
        Dim mail As New Email(uow) With {.Client = c, .EmailAddress = "ann@x"}
        Dim addr As New Address(uow) With {.Client = c, .AddressLine1 = "1 Main St"}
        ' A client of entry type 3 is expected in the third-party payer list, where Ann, of type
        ' 1, is not.
        Dim payer As New Client(uow) With {.FirstName = "Fund", .ClientEntryTypeID = 3}
        ' One contact of type 4 and one of type 1 are made, and the view receives them in separate
        ' lists.
        For Each t In {4, 1}
            Dim contact As New Contacts(uow) With {.Client = c, .ContactTypes = uow.GetObjectByKey(Of ContactTypes)(t), .MessageDetail = "t" & t}
        Next
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClient)()
        Dim shown As Client = Nothing, payers As XPCollection(Of Client) = Nothing
        ' Arg.Do captures the client object the presenter binds, so the edits below are made on
        ' that very object.
        view.Client = Arg.Do(Of Client)(Sub(x) shown = x)
        view.ThirdPartyList = Arg.Do(Of XPCollection(Of Client))(Sub(l) payers = l)

        Dim presenter As New ClientPresenter(view)
        presenter.LoadClient(c.ClientGUID)
        shown.FirstName = "Anne"
        shown.Phones(0).PhoneNo = "0499"
        ' The bound client gets a renamed first name, a changed phone and a removed e-mail, and
        ' all three are expected in the database after SaveClient.
        shown.Emails.Remove(shown.Emails(0))

        ' SaveClient returns 0 in this successful case.
        Assert.Equal(0, presenter.SaveClient())
        Assert.Equal({"Fund"}, payers.Select(Function(p) p.FirstName).ToArray())
        Assert.Equal("1 Main St", shown.Addresses.Single().AddressLine1)
        view.Received().CancellationQty = 2
        ' The view must receive the client's own ClientHistory collection.
        view.Received().ClientHistory = shown.ClientHistory
        Assert.Equal("t4", view.Contacts_Docs.Single().MessageDetail)
        Assert.Equal("t1", view.Contacts_Other.Single().MessageDetail)
        Assert.True(presenter.CanEditClientPractitioner)
        Dim saved = NewUow().GetObjectByKey(Of Client)(c.ClientGUID)
        Assert.Equal("Anne", saved.FirstName)
        Assert.Equal("0499", saved.Phones.Single().PhoneNo)
        Assert.Empty(saved.Emails)
        ' Loading and saving leave exactly one ClientHistory row.
        Assert.Single(saved.ClientHistory)
    End Sub

    <Fact>
    Public Sub ClientRightsDecideHistoryAndWhichDocumentsAreListed()
        Dim uow = NewUow()
        Dim c = Arrange(uow, -1, 0, 0)
        ' Three documents are made: one owned by user 5, one with owner 0 and one owned by user 7.
        For Each owner In {5, 0, 7}
            Dim contact As New Contacts(uow) With {.Client = c, .ContactTypes = uow.GetObjectByKey(Of ContactTypes)(4), .OwnerID = owner}
        Next
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClient)()
        Dim presenter As New ClientPresenter(view)

        ' no access row: demographics only
        presenter.LoadClient(c.ClientGUID)
        ' When the user has no row for the client, Contacts_Docs stays Nothing and no history row
        ' is written.
        Assert.Null(view.Contacts_Docs)
        Assert.False(presenter.CanEditClientPractitioner)
        Assert.Empty(NewUow().GetObjectByKey(Of Client)(c.ClientGUID).ClientHistory)

        ' own documents only: the user's and unowned ones
        Dim access As New ClientAccess(uow) With {.Client = c, .User = uow.GetObjectByKey(Of Users)(5), .Demographics = 1, .Documents = 2}
        uow.CommitChanges()
        ' Reloading picks up the new row, so rights are read again on each LoadClient.
        presenter.LoadClient(c.ClientGUID)
        Assert.Equal({0, 5}, view.Contacts_Docs.Select(Function(x) x.OwnerID).OrderBy(Function(x) x).ToArray())
    End Sub

    <Fact>
    Public Sub ConsultationIsCreatedOnFirstOpenWithThePreviousOneBesideIt()
        Dim uow = NewUow()
        Dim c = Arrange(uow, 1, 1, 3)
        ' Two appointments of practitioner 5 are made: a week-old one with stored notes, and
        ' today's, which has none yet.
        Dim earlier As New Appointments(uow) With {.Client = c, .AppointmentDate = Today.AddDays(-7), .PractitionerID = 5}
        Dim current As New Appointments(uow) With {.Client = c, .AppointmentDate = Today, .PractitionerID = 5}
        Dim notes As New Consultation(uow) With {.AppointmentGUID = earlier.AppointmentGUID, .CNumeric1 = 7}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClient)()
        Dim presenter As New ClientPresenter(view)
        presenter.LoadClient(c.ClientGUID)
        ' LoadAppointment works on the appointment set on the view here, so this must come first.
        view.AppointmentGUID = current.AppointmentGUID

        ' LoadAppointment returns True here, and today's consultation is created since none
        ' existed.
        Assert.True(presenter.LoadAppointment())
        view.Consultation.Single().CNumeric1 = 3
        ' SaveConsultation returns 0 here and stores the edited CNumeric1 of 3.
        Assert.Equal(0, presenter.SaveConsultation())

        ' The view is given the earlier appointment's notes, recognised by CNumeric1 7.
        view.Received().MostPreviousAppointment = Arg.Is(Of XPCollection(Of Consultation))(Function(l) l.Single().CNumeric1 = 7)
        Assert.Equal(3D, New XPCollection(Of Consultation)(NewUow(), Consultation.Fields.AppointmentGUID = current.AppointmentGUID).Single().CNumeric1)
    End Sub

    <Fact>
    Public Sub DeletedClientLosesItsRecordsButKeepsItsRow()
        Dim uow = NewUow()
        Dim c = Arrange(uow, 2, 1, 3)
        Dim appt As New Appointments(uow) With {.Client = c, .AppointmentDate = Today}
        Dim reminder As New AppointmentReminder(uow) With {.Appointment = appt}
        ' Friend refers back to Ann, so deleting Ann must clear that link.
        Dim referred As New Client(uow) With {.FirstName = "Friend", .ClientEntryTypeID = 1, .ReferredByClient = c.ClientGUID}
        Dim referral As New Referral(uow) With {.Client = c}
        Dim contact As New Contacts(uow) With {.Client = c, .MessageDetail = "x"}
        uow.CommitChanges()
        Dim presenter As New ClientPresenter(Substitute.For(Of IClient)())
        presenter.LoadClient(c.ClientGUID)

        ' DeleteClient acts on the client loaded just before.
        presenter.DeleteClient()

        Dim check = NewUow()
        ' The client row remains, with its entry type set to NotApplicable.
        Assert.Equal(CInt(ClientEntryType.NotApplicable), check.GetObjectByKey(Of Client)(c.ClientGUID).ClientEntryTypeID)
        Assert.Equal(Guid.Empty, check.GetObjectByKey(Of Client)(referred.ClientGUID).ReferredByClient)
        ' Every row in these tables belonged to Ann, including the history row written by
        ' LoadClient, so each count must drop to 0.
        For Each table In {"Appointments", "AppointmentReminder", "Referral", "Contacts", "ClientAccess", "ClientHistory"}
            Assert.Equal(0L, Convert.ToInt64(check.ExecuteScalar("SELECT COUNT(*) FROM " & table)))
        Next
    End Sub

    <Fact>
    Public Sub ReminderChoicesReachOnlyComingAppointmentsThatStand()
        Dim uow = NewUow()
        Dim c = Arrange(uow, 2, 1, 3)
        ' SMS reminders are switched on for the client before the commit, and each rebuilt
        ' reminder is expected to follow this setting.
        c.SMS_Reminder = True
        Dim past As New Appointments(uow) With {.Client = c, .AppointmentDate = Today.AddDays(-1)}
        Dim cancelled As New Appointments(uow) With {.Client = c, .AppointmentDate = Today.AddDays(2), .AppointmentCancelled = True}
        Dim coming As New Appointments(uow) With {.Client = c, .AppointmentDate = Today.AddDays(1)}
        ' An older e-mail reminder on the coming appointment is expected to be replaced, not kept
        ' beside the new one.
        Dim old As New AppointmentReminder(uow) With {.Appointment = coming, .AppointmentEmailReminder = True}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClient)()
        Dim presenter As New ClientPresenter(view)
        presenter.LoadClient(c.ClientGUID)

        ' UpdateReminders returns one short date plus a newline per appointment reached. Only
        ' tomorrow's counts, since yesterday's is past and the one in two days is cancelled.
        Assert.Equal(Today.AddDays(1).ToShortDateString() & vbNewLine, presenter.UpdateReminders())

        Dim reminders = New XPCollection(Of AppointmentReminder)(NewUow()).ToList()
        Assert.Equal(coming.AppointmentGUID, reminders.Single().AppointmentGUID)
        ' The stored reminder now uses SMS and not e-mail.
        Assert.True(reminders(0).AppointmentSMSReminder)
        Assert.False(reminders(0).AppointmentEmailReminder)
    End Sub

    <Fact>
    Public Sub EachOpenedClientHasItsOwnFolderAndAClientGoneElsewhereIsNoError()
        Dim uow = NewUow()
        Dim ann = Arrange(uow, 2, 1, 3)
        Dim bob As New Client(uow) With {.FirstName = "Bob", .ClientEntryTypeID = 1}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClient)()
        Dim presenter As New ClientPresenter(view)
        presenter.LoadClient(ann.ClientGUID)
        ' LocalSaveLocation ends with the loaded client's GUID and changes with each client
        ' opened.
        Assert.EndsWith(ann.ClientGUID.ToString(), presenter.LocalSaveLocation)
        presenter.LoadClient(bob.ClientGUID)
        Assert.EndsWith(bob.ClientGUID.ToString(), presenter.LocalSaveLocation)

        ' a client deleted elsewhere is simply not loaded
        presenter.LoadClient(Guid.NewGuid())
    End Sub

End Class
