Imports vellaLix.Data

''' <summary>Maintenance jobs on Client rows: meeting types, third parties, addresses, segments and bulk edits.</summary>
Public Class MaintenanceClientJobsTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Two clients are stored, one of entry type 2 and one of type 1. The test expects the
    ''' presenter to put only the type-2 client in the view's list, and an edit made through that
    ''' list to reach the database when Update runs.
    ''' </summary>
    <Fact>
    Public Sub MeetingTypesAreTheClientsOfEntryTypeTwo()
        Dim uow = NewUow()
        ' The type-1 client is a control row: if the presenter's filter let it into the list,
        ' Single() below would throw.
        Dim meeting As New Client(uow) With {.ClientEntryTypeID = 2, .FirstName = "Staff"}, person As New Client(uow) With {.ClientEntryTypeID = 1}
        uow.CommitChanges()
        ' An NSubstitute property keeps whatever is assigned to it, so MeetingTypeList reads back
        ' the collection the presenter's constructor put there.
        Dim view = Substitute.For(Of IMeetingType)()
        Dim presenter As New MeetingTypePresenter(view)
        Assert.Equal(meeting.ClientGUID, view.MeetingTypeList.Cast(Of Client).Single().ClientGUID)
        ' The edit goes through the view's list, not through meeting, so it can only be saved if
        ' that list belongs to the session that Update commits.
        view.MeetingTypeList(0).LastName = "meeting"
        presenter.Update()
        ' A fresh unit of work loads the row from the database, not from the presenter's objects,
        ' so a match here means the change was committed.
        Assert.Equal("meeting", NewUow().GetObjectByKey(Of Client)(meeting.ClientGUID).LastName)
    End Sub

    ''' <summary>
    ''' Entry type 3 marks the third parties. A payer added to the view's list in the presenter's
    ''' own unit of work should be saved by Update and come back after ReloadList, alongside the
    ''' stored payer.
    ''' </summary>
    <Fact>
    Public Sub ThirdPartiesAreListedReloadedAndSaved()
        Dim uow = NewUow()
        Dim payer As New Client(uow) With {.ClientEntryTypeID = 3, .FirstName = "Fund"}, person As New Client(uow) With {.ClientEntryTypeID = 1}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IThirdParty)()
        Dim presenter As New ThirdPartyPresenter(view)
        Assert.Equal(payer.ClientGUID, view.ThirdPartyList.Cast(Of Client).Single().ClientGUID)
        ' The new payer is built in presenter.uOW, the session the presenter commits, so Update
        ' can save it along with the rest of the list.
        view.ThirdPartyList.Add(New Client(presenter.uOW) With {.ClientEntryTypeID = 3, .FirstName = "Insurer"})
        presenter.Update()
        presenter.ReloadList()
        Assert.Equal({"Fund", "Insurer"}, view.ThirdPartyList.Cast(Of Client).Select(Function(c) c.FirstName))
    End Sub

    <Fact>
    Public Sub ThirdPartyAdditionBuildsThePayerInTheListsUnitOfWork()
        Dim uow = NewUow()
        ' The phone type is stored as "Mobile " with a trailing space while SetClientPhone below
        ' asks for "Mobile". The saved phone is still expected to carry this type, which is the
        ' only one stored.
        Dim mobile As New PhoneType(uow) With {.PhoneType_ = "Mobile "}, home As New AddressType(uow) With {.AddressType_ = "Home"}
        Dim pc As New Postcode(uow) With {.Postcode_ = "2000", .Suburb = "Sydney"}
        ' "Old" never sets Enabled. The assertion after construction expects it to be left out of
        ' the payment types the presenter offers, while the enabled "Cash" type stays.
        Dim cash As New PaymentTypes(uow) With {.PaymentType = "Cash", .Enabled = True}, old As New PaymentTypes(uow) With {.PaymentType = "Old"}
        uow.CommitChanges()
        Dim owner = NewUow()
        Dim view = Substitute.For(Of IThirdPartyAddition)()
        ' The view's client list lives in owner, a unit of work separate from uow. The payer is
        ' saved only when owner is committed below, which shows it is created in the list's
        ' session.
        view.ClientList = New XPCollection(Of Client)(owner)
        Dim payTypes As XPCollection(Of PaymentTypes) = Nothing
        ' Arg.Do on the setter captures the collection the constructor assigns to PaymentTypeList,
        ' so the test can inspect it afterwards.
        view.PaymentTypeList = Arg.Do(Of XPCollection(Of PaymentTypes))(Sub(x) payTypes = x)
        Dim presenter As New ThirdPartyAdditionPresenter(view)
        Assert.DoesNotContain("Old", payTypes.Cast(Of PaymentTypes).Select(Function(p) p.PaymentType))
        Dim payer = presenter.CreateNewThirdPartyRecord()
        payer.LastName = "Fund"
        presenter.SetClientPhone("Mobile", "0400")
        presenter.SetClientEmail("fund@example.com")
        ' No "Work" address type exists. The last assertion expects the saved address to carry
        ' "Home", the only type stored, together with the postcode the presenter looked up by its
        ' GUID.
        presenter.SetClientAddress("Work", "1 Main St", "", presenter.GetPostCode(pc.PostcodeGUID))
        presenter.UpdateClient()
        owner.CommitChanges()
        Dim saved = NewUow().GetObjectByKey(Of Client)(payer.ClientGUID)
        ' The payer is stored with entry type 3, the type the third-party list above filters on.
        Assert.Equal(3, saved.ClientEntryTypeID)
        ' Once the payer is saved, its own friendly ID is expected to fail validation, which means
        ' an ID already in use is refused.
        Assert.False(presenter.ValidateClientID(saved.FriendlyClientID))
        Assert.Equal(mobile.PhoneTypeGUID, saved.Phones.Cast(Of Phone).Single().PhoneType.PhoneTypeGUID)
        Assert.Equal("fund@example.com", saved.Emails.Cast(Of Email).Single().EmailAddress)
        Dim addr = saved.Addresses.Cast(Of Address).Single()
        Assert.Equal({home.AddressTypeGUID, pc.PostcodeGUID}, {addr.AddressType.AddressTypeGUID, addr.Postcode.PostcodeGUID})
    End Sub

    ''' <summary>
    ''' The presenter is handed the caller's unit of work. The postcode and address-type lists must
    ''' come from that same session, because their items are assigned to an address living in uow,
    ''' and uow is the one that gets committed.
    ''' </summary>
    <Fact>
    Public Sub NewAddressGetsLookupsFromTheCallersUnitOfWork()
        Dim uow = NewUow()
        Dim pc As New Postcode(uow) With {.Postcode_ = "2000"}, home As New AddressType(uow) With {.AddressType_ = "Home"}
        uow.CommitChanges()
        Dim client As New Client(uow)
        Dim address As New Address(uow) With {.Client = client}
        Dim view = Substitute.For(Of IAddressNew)()
        Dim presenter As New AddressNewPresenter(view, address, uow)
        Assert.Same(address, view.Address)
        address.Postcode = view.PostcodeList.Cast(Of Postcode).Single()
        address.AddressType = view.AddressTypeList.Cast(Of AddressType).Single()
        uow.CommitChanges()
        Dim saved = NewUow().GetObjectByKey(Of Address)(address.AddressGUID)
        Assert.Equal({pc.PostcodeGUID, home.AddressTypeGUID}, {saved.Postcode.PostcodeGUID, saved.AddressType.AddressTypeGUID})
    End Sub

    ''' <summary>
    ''' User 71 has a ClientAccess row for Ann only, so only Ann should appear among the visible
    ''' clients. Ann's single segment assignment (B) should appear in the segment list. A new
    ''' assignment of Bob to segment A should be saved by Update.
    ''' </summary>
    <Fact>
    Public Sub ClientSegmentsListAssignmentsAndVisibleClientsAndSaveNewOnes()
        Dim uow = NewUow()
        Dim user As New Users(uow) With {.UserID = 71}
        Dim ann As New Client(uow) With {.ClientEntryTypeID = 1, .FirstName = "Ann"}, bob As New Client(uow) With {.ClientEntryTypeID = 1, .FirstName = "Bob"}
        Dim access As New ClientAccess(uow) With {.User = user, .Client = ann, .Demographics = 1}
        Dim a As New Segment(uow) With {.SegmentName = "A"}, b As New Segment(uow) With {.SegmentName = "B"}
        Dim annB As New ClientSegment(uow) With {.Client = ann, .Segment = b}
        uow.CommitChanges()
        ' The presenter reads the current user from the registry value "UserID". The previous
        ' value is kept and put back straight after construction, so later code runs with the same
        ' user as before.
        Dim loggedIn = MPLicense.Config.GetRegistryValue("UserID")
        MPLicense.Config.SetRegistryValue("UserID", "71")
        Dim view = Substitute.For(Of IClientSegment)()
        Dim visible As ICollection(Of UserVisibleClientList) = Nothing
        view.ClientList = Arg.Do(Of ICollection(Of UserVisibleClientList))(Sub(x) visible = x)
        Dim presenter As New ClientSegmentPresenter(view)
        MPLicense.Config.SetRegistryValue("UserID", loggedIn)
        Assert.Equal({"Ann"}, visible.Select(Function(c) c.ClientFirstLastName))
        Assert.Equal(annB.ClientSegmentGUID, view.ClientSegmentList.Cast(Of ClientSegment).Single().ClientSegmentGUID)
        Dim s = presenter.CurrentSession
        ' Both the row and Bob are taken through the presenter's session, so every object Update
        ' commits belongs to one unit of work. SegmentList(0) has to be segment A for the last
        ' assertion to find Bob.
        view.ClientSegmentList.Add(New ClientSegment(s) With {.Client = s.GetObjectByKey(Of Client)(bob.ClientGUID), .Segment = presenter.SegmentList(0)})
        presenter.Update()
        Assert.Equal({"Bob"}, presenter.GetSegmentClientList("A").Cast(Of ClientSegment).Select(Function(c) c.Client.FirstName))
    End Sub

    ''' <summary>
    ''' One appointment falls a day after today and one a day before. Setting SMS_Reminder on the
    ''' client in bulk edit should copy the flag only to the upcoming appointment's reminder.
    ''' </summary>
    <Fact>
    Public Sub BulkEditCopiesReminderFlagsToUpcomingAppointments()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.ClientEntryTypeID = 1, .FirstName = "Ann"}
        Dim upcoming As New Appointments(uow) With {.Client = ann, .AppointmentDate = Today.AddDays(1)}
        Dim past As New Appointments(uow) With {.Client = ann, .AppointmentDate = Today.AddDays(-1)}
        uow.CommitChanges()
        For Each appt In {upcoming, past}
            ' Each reminder is keyed by its appointment's GUID, so the assertions below fetch
            ' reminders by appointment key. r is not used again; creating the object in uow is
            ' enough for the following commit to store it.
            Dim r As New AppointmentReminder(uow) With {.AppointmentGUID = appt.AppointmentGUID}
        Next
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClientBulkEdit)()
        ' ListCriteria is a criteria string that selects Ann. GetClientList loads the bulk-edit
        ' list from it, so ClientBulkEditList(0) below is Ann.
        Dim presenter As New ClientBulkEditPresenter(view) With {.ListCriteria = "FirstName = 'Ann'"}
        presenter.GetClientList()
        view.ClientBulkEditList(0).SMS_Reminder = True
        presenter.Update()
        Dim check = NewUow()
        Assert.True(check.GetObjectByKey(Of Client)(ann.ClientGUID).SMS_Reminder)
        Assert.True(check.GetObjectByKey(Of AppointmentReminder)(upcoming.AppointmentGUID).AppointmentSMSReminder)
        Assert.False(check.GetObjectByKey(Of AppointmentReminder)(past.AppointmentGUID).AppointmentSMSReminder)
    End Sub

End Class
