Imports System.Windows.Forms
Imports vellaLix.Data

''' <summary>
''' Checks the ledger-based reports against GeneralLedger rows built in a fresh unit of work. These
''' are EFT reconciliation and summary, health fund claims and payments, and referral value.
''' </summary>
Public Class MiscLedgerReportsTests
    Inherits MiscTest

    ''' <summary>
    ''' Creates an uncommitted ledger row. Status defaults to 1, and the optional client, fund and
    ''' payment type default to Nothing.
    ''' </summary>
    Private Shared Function GL(uow As UnitOfWork, id As Integer, type As Integer, at As Date, amount As Decimal, Optional client As Client = Nothing,
                               Optional status As Integer = 1, Optional fund As Guid = Nothing, Optional payType As Guid = Nothing) As GeneralLedger
        Return New GeneralLedger(uow) With {.GLID = id, .GLTransactionTypeID = type, .GLTransactionDateTime = at, .GLAmount = amount, .Client = client,
            .InvoiceStatus = status, .HealthFund = fund, .GLPaymentTypeGUID = payType}
    End Function

    ''' <summary>
    ''' Flattens each record to the chosen columns joined by "|", so 50D reads "50".
    ''' </summary>
    Private Shared Function Rows(view As XPDataView, ParamArray columns As String()) As String()
        Return view.Cast(Of DataViewRecord)().Select(Function(r) String.Join("|", columns.Select(Function(c) CStr(r(c))))).ToArray()
    End Function

    <Fact>
    Public Sub EFTReconciliationAndSummaryCoverTheDaysPaymentsAndRefunds()
        Dim uow = NewUow()
        Dim cash As New PaymentTypes(uow) With {.PaymentType = "Cash"}, eft As New PaymentTypes(uow) With {.PaymentType = "EFTPOS"}
        Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee"}
        uow.CommitChanges()
        GL(uow, 1, 1, #3/5/2024 10:00:00 AM#, 50D, ann, payType:=eft.PaymentTypeGUID)
        ' 11 PM is still 3/5, so this row is included and sorts last by time.
        GL(uow, 2, 1, #3/5/2024 11:00:00 PM#, 30D, ann, payType:=eft.PaymentTypeGUID)
        GL(uow, 3, 3, #3/5/2024 2:00:00 PM#, -20D, ann, payType:=cash.PaymentTypeGUID)
        ' This falls on 3/6, outside the reported day.
        GL(uow, 4, 1, #3/6/2024#, 40D, ann, payType:=eft.PaymentTypeGUID)
        ' Status 5 keeps this row out of both reports.
        GL(uow, 5, 1, #3/5/2024 9:00:00 AM#, 10D, ann, status:=5, payType:=eft.PaymentTypeGUID)
        ' A type-2 row with no payment type is left out of both reports.
        GL(uow, 6, 2, #3/5/2024 9:00:00 AM#, 80D, ann)
        uow.CommitChanges()

        Dim report = New EFTDailyReconciliationPresenter(Substitute.For(Of IEFTDailyReconciliation)()).GetEFTReport(#3/5/2024#, "M1")
        ' Rows are ordered by time: the 10 AM payment, the 2 PM refund, then the 11 PM payment.
        Assert.Equal({"1|EFTPOS|50|Ann", "3|Cash|-20|Ann", "2|EFTPOS|30|Ann"}, Rows(report, "GLID", "PaymentType", "GLAmount", "ClientFirstName"))
        Dim summary = New EFTDailySummaryPresenter(Substitute.For(Of IEFTDailySummary)()).GetSummaryReport(#3/5/2024#)
        ' Rows are grouped by type and payment type. The two EFTPOS payments give 50 + 30 = 80,
        ' and the cash refund gives −20.
        Assert.Equal({"1|EFTPOS|2|80", "3|Cash|1|-20"}, Rows(summary, "GLTransactionTypeID", "PaymentType", "TransactionCount", "TotalAmount"))
    End Sub

    <Fact>
    Public Sub HealthPointClaimsAndPaymentsCoverTheRangeThroughItsLastDay()
        Dim uow = NewUow()
        Dim hcf As New HealthFund(uow) With {.HealthFund_ = "HCF"}
        Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee"}
        uow.CommitChanges()
        Dim paid = GL(uow, 1, 2, #3/5/2024#, 100D, ann, fund:=hcf.HealthFundGUID)
        ' A row at 4 PM on the range's last day must still count.
        Dim part = GL(uow, 2, 2, #3/10/2024 4:00:00 PM#, 80D, ann, fund:=hcf.HealthFundGUID)
        Dim late = GL(uow, 3, 2, #3/11/2024#, 60D, ann, fund:=hcf.HealthFundGUID)
        Dim noFund = GL(uow, 4, 2, #3/6/2024#, 70D, ann)
        ' This item's 75 rebate becomes the invoice's ClaimAmount. An invoice without an item
        ' shows 0.
        Dim item As New InvoicesItems(uow) With {.GeneralLedger = paid, .InvoiceItemRebateAmount = 75D}
        ' Each tuple is (invoice, amount paid, payment time, payment GLID). A type-1 ledger row is
        ' made for the payment and linked to the invoice.
        For Each x In {(paid, 100D, #3/6/2024#, 11), (part, 30D, #3/10/2024 5:00:00 PM#, 12), (noFund, 70D, #3/7/2024#, 13), (late, 60D, #3/11/2024#, 14)}
            Dim p As New GeneralLedgerPayment(uow) With {.GLGUID = GL(uow, x.Item4, 1, x.Item3, x.Item2, ann), .GLPaymentForGLGUID = x.Item1, .AmountPaid = x.Item2}
        Next
        uow.CommitChanges()
        Dim presenter As New HealthPointClaimsReconciliationPresenter(Substitute.For(Of IHealthPointClaimsReconciliation)())

        Assert.Equal({"1|HCF|75|100|100", "2|HCF|0|80|30"}, Rows(presenter.GetHFClaimsReport(#3/1/2024#, #3/10/2024#, "M1", False), "GLID", "HealthFund", "ClaimAmount", "GLAmount", "AmountPaid"))
        ' The True flag keeps only invoice 2, whose 30 paid falls short of its 80.
        Assert.Equal({"2"}, Rows(presenter.GetHFClaimsReport(#3/1/2024#, #3/10/2024#, "M1", True), "GLID"))
        Dim payments = New HealthPointPaymentsReconciliationPresenter(Substitute.For(Of IHealthPointPaymentsReconciliation)()).GetHFPaymentsReport(#3/1/2024#, #3/10/2024#, "M1")
        ' Payment 13 (for the fund-less invoice) and payment 14 (on 3/11) are not listed.
        Assert.Equal({"11|1|HCF|100", "12|2|HCF|30"}, Rows(payments, "GLID", "InvoiceGLID", "HealthFund", "AmountPaid"))
    End Sub

    <Fact>
    Public Sub ReferralValueTotalsIncomePerReferrerOfEitherKind()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee"}
        uow.CommitChanges()
        Dim bob As New Client(uow) With {.FirstName = "Bob", .LastName = "Ray", .ReferredByClient = ann.ClientGUID}
        Dim referral As New Referral(uow) With {.Client = ann, .Referrers = New Referrers(uow) With {.ReferrerFirstName = "Dr", .ReferrerLastName = "Who"}}
        GL(uow, 1, 2, #3/5/2024#, 100D, ann)
        GL(uow, 2, 2, #3/6/2024#, 50D, bob)
        GL(uow, 3, 1, #3/6/2024#, 50D, bob)
        ' This row is dated 3/31, yet the Medical total stays at 100, so this income is expected
        ' not to count.
        GL(uow, 4, 2, #3/31/2024#, 30D, ann)
        uow.CommitChanges()
        Dim presenter As New ReferralValueReportPresenter(Substitute.For(Of IReferralValueReport)()) With {.StartDate = "2024.03.01", .EndDate = "2024.03.31"}
        Dim report = Function(type As Integer) presenter.GetReferralValueReport(MPLicense.Config.getDBCommand(), type).Rows.Cast(Of DataRow).
            Select(Function(r) r("ReferrerName") & "|" & r("ReferrerType") & "|" & CDec(r("Income"))).ToArray()

        ' Type 0 lists both kinds of referrer. The referred client's type-2 income gives 50, since
        ' the type-1 row does not count, and the doctor gets 100.
        Assert.Equal({"Ann Lee|Client|50", "Dr Who|Medical|100"}, report(0))
        ' Types 1 and 2 each pick out one kind: Medical and Client respectively.
        Assert.Equal({"Dr Who|Medical|100"}, report(1))
        Assert.Equal({"Ann Lee|Client|50"}, report(2))
        ' An impossible date makes the query fail. The presenter is expected to return Nothing and
        ' show a message box, answered OK inside the MessageBoxes scope, whose text starts with
        ' the method name.
        presenter.EndDate = "2024.13.45"
        Using boxes As New MessageBoxes(DialogResult.OK)
            Assert.Null(presenter.GetReferralValueReport(MPLicense.Config.getDBCommand(), 0))
            Assert.Contains(boxes.Texts, Function(t) t.StartsWith("GetReferralValueReport"))
        End Using
    End Sub

    <Fact>
    Public Sub ReferralValueCountsEachIncomeOnceForTheClientsCurrentReferrer()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee"}, bob As New Client(uow) With {.FirstName = "Bob", .LastName = "Ray"}
        Dim who As New Referrers(uow) With {.ReferrerFirstName = "Dr", .ReferrerLastName = "Who"}, no As New Referrers(uow) With {.ReferrerFirstName = "Dr", .ReferrerLastName = "No"}
        ' Each tuple is (client, referrer, date, current flag). The second client's current
        ' referral is the older of its two.
        For Each r In {(ann, who, #1/5/2024#, False), (ann, who, #2/5/2024#, False), (bob, no, #2/5/2024#, False), (bob, who, #1/5/2024#, True)}
            Dim referral As New Referral(uow) With {.Client = r.Item1, .Referrers = r.Item2, .ReferralDate = r.Item3, .IsCurrentReferral = r.Item4}
        Next
        GL(uow, 1, 2, #3/5/2024#, 100D, ann)
        GL(uow, 2, 2, #3/6/2024#, 40D, bob)
        uow.CommitChanges()
        Dim presenter As New ReferralValueReportPresenter(Substitute.For(Of IReferralValueReport)()) With {.StartDate = "2024.03.01", .EndDate = "2024.03.31"}

        ' Both of the first client's referrals name the same referrer, yet its 100 is counted
        ' once. The second client's 40 goes to the current referrer rather than the newer one,
        ' giving 100 + 40 = 140.
        Assert.Equal({"Dr Who|140"}, presenter.GetReferralValueReport(MPLicense.Config.getDBCommand(), 1).Rows.Cast(Of DataRow).
            Select(Function(r) r("ReferrerName") & "|" & CDec(r("Income"))).ToArray())
    End Sub

End Class
