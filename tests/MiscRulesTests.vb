Imports vellaLix.Data

Public Class MiscRulesTests
    Inherits MiscTest

    <Fact>
    Public Sub AppointmentBookIsUpToDateUntilAnAppointmentChangesAfterTheLastOnlineUpdate()
        ' The test starts and ends with the stored last-update time emptied, so no earlier run
        ' decides whether the book counts as up to date, and the Finally block restores the empty
        ' value even when an assertion fails.
        MPLicense.Config.SetRegistryValue("LastAppointmentUpdateTime", "")
        Try
            Dim notifier As New AppointmentRefreshRequiredNotifier()
            Assert.False(notifier.IsUpToDate())
            ' Recording with False leaves the book out of date. Only recording with True marks it
            ' up to date, as the next two asserts show.
            notifier.UpdateRegistryWithLastAppointmentUpdateTime(False)
            Assert.False(notifier.IsUpToDate())
            notifier.UpdateRegistryWithLastAppointmentUpdateTime(True)
            Assert.True(notifier.IsUpToDate())

            ' Waits more than a second so the appointment committed below is later than the
            ' recorded update time, even if the two times compare at whole-second resolution.
            Threading.Thread.Sleep(1100)
            Dim uow = NewUow()
            Dim a As New Appointments(uow) With {.AppointmentDate = Date.Today}
            uow.CommitChanges()
            ' Committing any new appointment after the recorded time makes the book out of date
            ' again.
            Assert.False(notifier.IsUpToDate())
        Finally
            MPLicense.Config.SetRegistryValue("LastAppointmentUpdateTime", "")
        End Try
    End Sub

    <Fact>
    Public Sub ReferralInfoCountsTheUncancelledVisitsInDateOrder()
        Dim uow = NewUow()
        Dim referral As New Referral(uow) With {.ReferralDurationNoOfVisits = 10}, none As New Referral(uow)
        Dim visit = Function(at As Date, off As Boolean) New Appointments(uow) With {.AppointmentReferralGUID = referral, .AppointmentStartTime = at, .AppointmentCancelled = off}
        ' Visits are created out of date order, so the count has to come from the start times. The
        ' uncancelled visits fall on the 1st, 5th and 9th, so the 9th is visit 3 of 10 and the 1st
        ' is visit 1. The cancelled visit on the 3rd is not counted and reads 0/10.
        Dim third = visit(#3/9/2024#, False), first = visit(#3/1/2024#, False), cancelled = visit(#3/3/2024#, True), second = visit(#3/5/2024#, False)
        Dim other As New Appointments(uow) With {.AppointmentReferralGUID = none}
        uow.CommitChanges()

        Dim read = NewUow()
        Dim info = Function(r As Referral, a As Appointments) New ReferralInfo(If(r Is Nothing, Nothing, read.GetObjectByKey(Of Referral)(r.ReferralGUID)), a.AppointmentGUID).ReferralInfoString
        ' The string is empty for a referral with no visit count set, and also when no referral is
        ' passed at all.
        Assert.Equal({"3/10", "1/10", "0/10", "", ""}, {info(referral, third), info(referral, first), info(referral, cancelled), info(none, other), info(Nothing, first)})
    End Sub

End Class
