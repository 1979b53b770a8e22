Imports vellaLix.Data

''' <summary>
''' Checks ReferralReportPresenter's two criteria: referrals whose own date is in range, and
''' referrals whose first uncancelled appointment is in range, optionally for one user.
''' </summary>
Public Class ReportsBReferralTests
    Inherits DatabaseTest

    ' Two referrals of Ann Lee: one dated 10 March (first appointment 2 April with user 7, an earlier
    ' cancelled one with user 8), one dated 20 February (first appointment 5 March with user 8).
    Private Shared Sub ArrangeReferrals()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee", .ClientEntryTypeID = 1}
        Dim gp As New Referrers(uow) With {.ReferrerFirstName = "Tom", .ReferrerLastName = "Gray", .ReferrerOrganisation = "Hill Clinic"}
        Dim reason As New ReferralReason(uow) With {.ReferralReason_ = "Back pain"}
        ' Only this referral has a reason; the other leaves ReferralReason unset.
        Dim march As New Referral(uow) With {.Client = ann, .Referrers = gp, .ReferralReason = reason, .ReferralDate = #3/10/2024#}
        Dim february As New Referral(uow) With {.Client = ann, .Referrers = gp, .ReferralDate = #2/20/2024#}
        ' Each appointment runs 9:00 to 10:00 and is tied to its referral through
        ' AppointmentReferralGUID.
        Dim appointment = Sub(r As Referral, day As Date, user As Integer, cancelled As Boolean)
                              Dim a As New Appointments(uow) With {.Client = ann, .AppointmentReferralGUID = r, .AppointmentDate = day,
                                  .AppointmentStartTime = day.AddHours(9), .AppointmentEndTime = day.AddHours(10), .PractitionerID = user, .AppointmentCancelled = cancelled}
                          End Sub
        appointment(march, #4/2/2024#, 7, False)
        ' This cancelled appointment comes before the uncancelled one, so a first-appointment
        ' lookup that counted it would give the wrong date and user.
        appointment(march, #3/30/2024#, 8, True)
        appointment(february, #3/5/2024#, 8, False)
        uow.CommitChanges()
    End Sub

    <Fact>
    Public Sub ReferralReportByReferralDateListsTheReferralsDatedInTheRange()
        ArrangeReferrals()
        Dim view = Substitute.For(Of IReferralReport)()
        view.StartDate.Returns(#3/1/2024#)
        ' The range ends on the later referral's own date and still expects that referral, while
        ' the earlier one falls before the start.
        view.EndDate.Returns(#3/10/2024#)
        Dim table As DataTable = Nothing
        view.ReferralList = Arg.Do(Of DataTable)(Sub(t) table = t)

        ' With the ReferralDate criterion, results go to ReferralList, never ReferralList1; -1 is
        ' passed as the user.
        Call New ReferralReportPresenter(view).GetReferralList(ReferralCriteria.ReferralDate, -1)

        Dim row = table.Rows.Cast(Of DataRow)().Single()
        Assert.Equal("Ann", row("FirstName"))
        Assert.Equal(#3/10/2024#, row("ReferralDate"))
        Assert.Equal("Tom Gray", row("ReferrerName"))
        Assert.Equal("Back pain", row("ReferralReason"))
        ' The first appointment reported is the uncancelled one, not the earlier cancelled one.
        Assert.Equal(#4/2/2024#, row("FirstAppointmentDate"))
        view.DidNotReceive().ReferralList1 = Arg.Any(Of DataTable)()
    End Sub

    <Fact>
    Public Sub ReferralReportByFirstAppointmentTakesTheFirstUncancelledAppointmentAndTheUser()
        ArrangeReferrals()
        Dim view = Substitute.For(Of IReferralReport)()
        view.StartDate.Returns(#3/1/2024#)
        ' This range covers both referrals' first uncancelled appointments.
        view.EndDate.Returns(#4/30/2024#)
        Dim tables As New List(Of DataTable)
        view.ReferralList1 = Arg.Do(Of DataTable)(Sub(t) tables.Add(t))
        Dim presenter As New ReferralReportPresenter(view)

        presenter.GetReferralList(ReferralCriteria.FirstAppt, -1)
        ' For user 8, only the earlier referral qualifies: user 8's appointment on the later
        ' referral is cancelled.
        presenter.GetReferralList(ReferralCriteria.FirstAppt, 8)
        ' User 9 has no appointments, and the view is expected to receive Nothing rather than an
        ' empty table.
        presenter.GetReferralList(ReferralCriteria.FirstAppt, 9)

        ' With -1 both referrals are listed, ordered by first appointment date.
        Assert.Equal({#3/5/2024#, #4/2/2024#}, tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CDate(r("FirstAppointmentDate"))))
        Assert.Equal(#2/20/2024#, tables(1).Rows.Cast(Of DataRow)().Single()("ReferralDate"))
        Assert.Null(tables(2))
        view.DidNotReceive().ReferralList = Arg.Any(Of DataTable)()
    End Sub

End Class
