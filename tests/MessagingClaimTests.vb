Imports MPClaiming
Imports MPClaiming.Reports
Imports vellaLix.Data

Public Class MessagingClaimTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Payment-type GUID given to the refund ledger entry. AlreadyPreparedForResubmission below
    ''' tells apart the invoice paid by this refund and the invoice paid by an untyped payment.
    ''' </summary>
    Private Const CardRefund As String = "22222222-2222-2222-2222-222222222226"

    <Fact>
    Public Sub ClaimReportListsThePeriodChecksStatusAndVoidsAClaim()
        ' The keys are copied out before the unit of work is disposed, so later checks reload the
        ' rows through fresh units of work.
        Dim claimGuid As Guid, invoiceGuid As Guid, paymentGuid As Guid, oldInvoiceGuid As Guid
        Using uow = NewUow()
            Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee"}
            Dim invoice As New GeneralLedger(uow) With {.Client = ann, .GLTransactionDateTime = New Date(2024, 5, 6, 10, 0, 0)}
            Dim payment As New GeneralLedger(uow) With {.Client = ann, .GLTransactionDateTime = New Date(2024, 5, 6, 10, 0, 0)}
            Dim refund As New GeneralLedger(uow) With {.Client = ann, .GLPaymentTypeGUID = New Guid(CardRefund)}
            Dim paid As New GeneralLedgerPayment(uow) With {.GLGUID = refund, .GLPaymentForGLGUID = invoice}
            Dim old As New GeneralLedger(uow) With {.Client = ann, .GLTransactionDateTime = New Date(2024, 4, 30, 23, 0, 0)}
            Dim paidOld As New GeneralLedgerPayment(uow) With {.GLGUID = payment, .GLPaymentForGLGUID = old}
            ' Only C1's invoice falls inside the requested period. C0's invoice is dated 30 April
            ' 23:00, before the 1 May FromDate, so the report lists one row.
            Dim claim As New MedicareClaimHistory(uow) With {.Invoice = invoice, .Payment = payment, .ClaimID = "C1", .ClaimStatus = "SUBMITTED"}
            Dim oldClaim As New MedicareClaimHistory(uow) With {.Invoice = old, .ClaimID = "C0"}
            uow.CommitChanges()
            claimGuid = claim.MedicareClaimHistoryGUID : invoiceGuid = invoice.GLGUID : paymentGuid = payment.GLGUID : oldInvoiceGuid = old.GLGUID
        End Using
        Dim view = Substitute.For(Of IMedicareClaimReport)()
        view.FilterValue.Returns(CInt(ReportDateRange.Other))
        view.FromDate.Returns(New Date(2024, 5, 1))
        view.ToDate.Returns(New Date(2024, 5, 6))   ' the whole last day counts
        Dim data As XPView = Nothing
        ' Arg.Do captures whatever XPView the presenter assigns to ReportData, because the view
        ' keeps nothing itself.
        view.ReportData = Arg.Do(Of XPView)(Sub(v) data = v)
        Dim presenter As New MedicareClaimReportPresenter(view)

        presenter.GetReportData()
        Assert.Equal(1, data.Count)
        Assert.Equal("C1", data(0)("ClaimID"))
        ' The client column joins the first and last names with one space.
        Assert.Equal("Ann Lee", data(0)("ClientFirstLastName"))

        ' ClaimStatuses is shared static state. Clearing it stops entries left by other tests from
        ' answering for C1.
        Main.ClaimStatuses.Clear()
        Main.ClaimStatuses("C1") = "PAID"
        ' CheckStatus looks the status up by claim ID, so it returns PAID for C1 even though the
        ' claim row stores SUBMITTED.
        Assert.Equal("PAID", presenter.CheckStatus(data(0)("ClaimID"), data(0)("MedicareClaimHistoryGUID"), Nothing))

        ' a claim whose invoice has a card or direct-debit refund is not voided; one without is
        Assert.False(presenter.AlreadyPreparedForResubmission(invoiceGuid))
        ' The old invoice's only payment is the ledger entry with no payment type set, so it
        ' counts as prepared.
        Assert.True(presenter.AlreadyPreparedForResubmission(oldInvoiceGuid))
        ' VoidClaim takes the claim key and the name of the user to record against the change.
        presenter.VoidClaim(claimGuid, "Sam Ray")
        Using uow = NewUow()
            Assert.Equal("MANUALLY DECLINED", uow.GetObjectByKey(Of MedicareClaimHistory)(claimGuid).ClaimStatus)
            ' The invoice and the payment ledger entries of the voided claim both get the note and
            ' the user's name added to their history.
            For Each gl In {invoiceGuid, paymentGuid}
                Dim history = uow.GetObjectByKey(Of GeneralLedger)(gl).GLHistory
                Assert.Contains("Sam Ray", history)
                Assert.Contains("Claim manually declined.", history)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Each provider is linked to the Users row with key 5, so that user has to exist in the same
    ''' unit of work before this runs, as the test arranges.
    ''' </summary>
    Private Shared Function Provider(uow As UnitOfWork, group As MedicareAuthGroup, number As String, active As Boolean) As ProviderDetails
        Return New ProviderDetails(uow) With {.MedicareAuthGroup = group, .ProviderNumber = number, .Active = active, .User = uow.GetObjectByKey(Of Users)(5)}
    End Function

    <Fact>
    Public Sub AuthGroupsAreComparedWithTheServiceAndFixed()
        Using uow = NewUow()
            Dim user As New Users(uow) With {.UserID = 5}
            Dim group As New MedicareAuthGroup(uow) With {.MinorId = 7}
            Dim localOnly As New MedicareAuthGroup(uow) With {.MinorId = 9}
            ' D1 is added twice to group 7 so that it is reported as a duplicate. Group 9 has no
            ' providers and no matching group at the service.
            Provider(uow, group, "P1", True) : Provider(uow, group, "P2", True) : Provider(uow, group, "P3", True)
            Provider(uow, group, "D1", True) : Provider(uow, group, "D1", True)
            uow.CommitChanges()
        End Using
        ' AuthGroups is shared static data. It is cleared and then filled with groups 7 and 8; in
        ' group 7, P1 is active, P2 is inactive and P3 is absent.
        Main.AuthGroups.Clear()
        Dim served As New AuthGroupReportItem With {.minorID = 7}
        served.providers.Add(New AuthGroupReportProvider With {.providerNumber = "P1", .active = True})
        served.providers.Add(New AuthGroupReportProvider With {.providerNumber = "P2", .active = False})
        Main.AuthGroups.AddRange({served, New AuthGroupReportItem With {.minorID = 8}})
        Dim view = Substitute.For(Of IMedicareAuthGroups)()
        Dim presenter As New MedicareAuthGroupsPresenter(view)

        ' The test assigns both lists to the view itself, the way a form would, before FixErrors
        ' runs.
        Dim report = presenter.GetData()
        view.ClaimingAuthGroupList = report
        view.MPAuthGroupList = presenter.GetProviderData()
        ' Of minor IDs 7, 8 and 9, only 7 exists both locally and at the service, and only 7 is
        ' reported.
        Assert.Equal({7}, report.items.Select(Function(g) g.minorID))
        Dim statuses = view.MPAuthGroupList.Single(Function(g) g.MinorId = 7).Providers.Select(Function(p) p.ProviderNumber & " " & p.ErrorStatus).OrderBy(Function(s) s)
        ' P1 is active on both sides. P2 is active locally but inactive at the service. P3 is
        ' missing from the service. Both D1 rows are flagged as duplicates.
        Assert.Equal({"D1 Duplicate", "D1 Duplicate", "P1 OK", "P2 Mismatch", "P3 Missing"}, statuses)

        ' Two fixes are applied, one per SUCCESS line: P2 is activated and P3 is added at the
        ' service, while D1 is left alone.
        Assert.Equal("SUCCESS" & vbCrLf & "SUCCESS" & vbCrLf, presenter.FixErrors())
        Assert.Equal({"P1 True", "P2 True", "P3 True"}, served.providers.Select(Function(p) p.providerNumber & " " & p.active).OrderBy(Function(s) s))

        ' A FORBIDDEN status makes FixErrors return text starting with License Mismatch. The
        ' Finally block restores SUCCESS so the shared status does not carry into other tests.
        Main.AuthGroupReportStatus = "FORBIDDEN"
        Try
            Assert.StartsWith("License Mismatch.", presenter.FixErrors())
        Finally
            Main.AuthGroupReportStatus = "SUCCESS"
        End Try
    End Sub

End Class
