Imports DevExpress.XtraScheduler
Imports vellaLix.Data

Public Class BookClientTests
    Inherits DatabaseTest

    ''' <summary>
    ''' A fixed day keeps the loaded one-day interval and the appointments placed in it in step.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2026, 3, 2)

    ''' <summary>
    ''' Sets up the settings (a default MPSettings when none is given), a one-day interval starting
    ''' at Day and the appointment GUID, then calls GetAppointments, so AppointmentList is filled
    ''' before any query in the tests.
    ''' </summary>
    Private Shared Function OpenBook(Optional mps As MPSettings = Nothing, Optional appointmentGuid As Guid = Nothing) As AppointmentBookPresenter
        Dim view = Substitute.For(Of IAppointmentBook)()
        view.MPS.Returns(If(mps, New MPSettings()))
        view.OldInterval.Returns(New TimeInterval(Day, Day.AddDays(1)))
        view.AppointmentGUID.Returns(appointmentGuid)
        Dim book As New AppointmentBookPresenter(view, False)
        book.GetAppointments()
        Return book
    End Function

    <Fact>
    Public Sub AConsultationRecordIsAddedOnceAndDeletedOnlyWhenItIsTheOnlyOne()
        Dim appt = Guid.NewGuid(), twice = Guid.NewGuid()
        Dim book = OpenBook(appointmentGuid:=appt)
        ' The second call for the same appointment must not add a second record; the Single check
        ' below depends on this.
        book.AddConsultation(appt)
        book.AddConsultation(appt)
        Assert.Single(New XPCollection(Of Consultation)(NewUow()))
        ' A freshly added record counts as empty; once CText3 holds text, the same check turns
        ' false.
        Assert.True(AppointmentBookPresenter.ConsultationRecordEmpty(appt))
        Dim uow = NewUow()
        uow.FindObject(Of Consultation)(Nothing).CText3 = "Sore knee"
        ' Two records for one appointment are saved directly, bypassing AddConsultation, to set up
        ' the multiple-record case.
        Dim a As New Consultation(uow) With {.AppointmentGUID = twice}, b As New Consultation(uow) With {.AppointmentGUID = twice}
        uow.CommitChanges()
        Assert.False(AppointmentBookPresenter.ConsultationRecordEmpty(appt))

        ' The single record for appt is deleted even though it now has text, while the call for
        ' twice leaves both of its records, so only the two twice records remain.
        book.DeleteConsultation()
        OpenBook(appointmentGuid:=twice).DeleteConsultation()
        Assert.Equal({twice, twice}, New XPCollection(Of Consultation)(NewUow()).Select(Function(c) c.AppointmentGUID))
    End Sub

    <Fact>
    Public Sub MovingAnAppointmentToAnotherReferralRecountsBothReferralsUncancelledVisits()
        Dim uow = NewUow()
        Dim client As New Client(uow) With {.FirstName = "Ivy"}
        ' The old referral starts with a stale count of 3, showing that the check recounts from
        ' the appointments instead of adjusting the stored number.
        Dim oldRef As New Referral(uow) With {.Client = client, .EAPReferralQtyUsed = 3}, newRef As New Referral(uow) With {.Client = client}
        Dim moved As New Appointments(uow) With {.Client = client, .AppointmentReferralGUID = oldRef}
        Dim kept As New Appointments(uow) With {.Client = client, .AppointmentReferralGUID = oldRef}
        Dim off As New Appointments(uow) With {.Client = client, .AppointmentReferralGUID = oldRef, .AppointmentCancelled = True}
        uow.CommitChanges()
        moved.AppointmentReferralGUID = newRef
        uow.CommitChanges()

        ' After the move, the old referral keeps one uncancelled visit (kept; the cancelled one is
        ' ignored) and the new referral has one (moved); the second assertion shows both counts
        ' were also saved.
        OpenBook().CheckAppointmentReferral(oldRef, newRef, client)
        Assert.Equal({1, 1}, {oldRef.EAPReferralQtyUsed, newRef.EAPReferralQtyUsed})
        Dim check = NewUow()
        Assert.Equal({1, 1}, {check.GetObjectByKey(Of Referral)(oldRef.ReferralGUID).EAPReferralQtyUsed, check.GetObjectByKey(Of Referral)(newRef.ReferralGUID).EAPReferralQtyUsed})
    End Sub

    <Fact>
    Public Sub CalendarShowsTheClientsFlagTasksBalancePhonesAndFirstVisit()
        Dim uow = NewUow()
        Dim client As New Client(uow) With {.FirstName = "Ivy", .RedFlag = True, .RedFlagNote = "Allergic"}
        Dim plain As New Client(uow) With {.FirstName = "Max"}
        ' The appointment lies inside the loaded interval, so GetClient can hand back the same
        ' Client instance that AppointmentList holds, which Assert.Same checks.
        Dim appt As New Appointments(uow) With {.Client = client, .AppointmentDate = Day, .AppointmentStartTime = Day.AddHours(9)}
        Dim open As New Task(uow) With {.Client = client}, done As New Task(uow) With {.Client = client, .Completed = True}
        Dim mobile As New Phone(uow) With {.Client = client, .PhoneNo = "0400 111 222", .PrimaryPhone = True, .PhoneType = New PhoneType(uow) With {.PhoneType_ = "Mobile"}}
        Dim home As New Phone(uow) With {.Client = client, .PhoneNo = "9555 1234", .PhoneType = New PhoneType(uow) With {.PhoneType_ = "Home"}}
        ' The balance is invoices minus payments: 80 − 30 = 50.
        Dim invoice As New GeneralLedger(uow) With {.Client = client, .GLTransactionTypeID = 2, .GLAmount = 80, .InvoiceStatus = 1}
        Dim paid As New GeneralLedger(uow) With {.Client = client, .GLTransactionTypeID = 1, .GLAmount = 30, .InvoiceStatus = 1}
        uow.CommitChanges()

        Dim book = OpenBook(New MPSettings With {.ShowOutstandingBalance = True})
        Dim shown = book.GetClient(client.ClientGUID)
        Assert.Same(book.AppointmentList.Single().Client, shown)
        Assert.True(book.ClientHasRedFlag(shown))
        Assert.Equal("Allergic", book.GetClientRedFlagNote(shown))
        Assert.Equal(1, book.GetIncompleteTasks(shown))
        Assert.Equal({True, False}, {book.ClientHasOutstandingBalance(client.ClientGUID), book.ClientHasOutstandingBalance(plain.ClientGUID)})
        Assert.Equal(50D, book.GetOutstandingBalance(client.ClientGUID))
        ' Each phone is shown as type, colon and number, joined by CRLF, with the primary phone
        ' first.
        Assert.Equal("Mobile: 0400 111 222" & vbCrLf & "Home: 9555 1234", book.GetPhoneNos(client.ClientGUID, True))
        ' A book opened with default settings, where ShowOutstandingBalance is off, reports no
        ' balance for the same client.
        Assert.False(OpenBook().ClientHasOutstandingBalance(client.ClientGUID))

        Assert.True(AppointmentBookPresenter.IsFirstAppointment(client.ClientGUID))
        ' Even a cancelled second appointment makes IsFirstAppointment false, so cancelled
        ' appointments are counted.
        Dim second As New Appointments(uow) With {.Client = client, .AppointmentCancelled = True}
        uow.CommitChanges()
        Assert.False(AppointmentBookPresenter.IsFirstAppointment(client.ClientGUID))
    End Sub

    <Fact>
    Public Sub AMobileNumberAndAnEmailAddressAddedFromTheCalendarAreSavedAsPrimary()
        Dim uow = NewUow()
        Dim client As New Client(uow) With {.FirstName = "Ivy"}
        ' Only the Mobile type is flagged IsMobilePhoneType, and the saved phone must carry that
        ' type's GUID, not the Home type created first.
        Dim home As New PhoneType(uow) With {.PhoneType_ = "Home"}, mobile As New PhoneType(uow) With {.PhoneType_ = "Mobile", .IsMobilePhoneType = True}
        uow.CommitChanges()
        Dim book = OpenBook()
        Dim shown = book.GetClient(client.ClientGUID)
        book.AddMobileNumber(shown, "0400 999 888")
        book.AddEmailAddress(shown, "ivy@example.com")
        Assert.Equal("Mobile: 0400 999 888", book.GetPhoneNos(shown, False))

        Dim check = NewUow()
        ' Single asserts that exactly one phone and one email were stored for the client, both
        ' through a fresh unit of work.
        Dim phone = New XPCollection(Of Phone)(check).Single()
        Assert.Equal({"0400 999 888", mobile.PhoneTypeGUID.ToString(), client.ClientGUID.ToString()}, {phone.PhoneNo, phone.PhoneType.PhoneTypeGUID.ToString(), phone.Client.ClientGUID.ToString()})
        Assert.True(phone.PrimaryPhone)
        Dim email = New XPCollection(Of Email)(check).Single()
        Assert.Equal({"ivy@example.com", client.ClientGUID.ToString()}, {email.EmailAddress, email.Client.ClientGUID.ToString()})
        Assert.True(email.PrimaryEmail)
    End Sub

End Class
