Imports vellaLix.Data

Public Class ReportsABankingReportTests
    Inherits ReportsATest

    ''' <summary>
    ''' Makes a ledger entry of 50 for practitioner 5 unless told otherwise; a banked entry also
    ''' gets the fixed banked date 3/2/2024, an unbanked one a null date.
    ''' </summary>
    Private Shared Function Ledger(uow As UnitOfWork, type As Integer, id As Integer, at As Date, Optional practitioner As Integer = 5, Optional banked As Boolean = False) As GeneralLedger
        Return New GeneralLedger(uow) With {.GLTransactionTypeID = type, .GLID = id, .GLTransactionDateTime = at, .GLAmount = 50D,
            .GLPractitionerID = practitioner, .GLPaymentBanked = banked, .GLPaymentBankedDate = If(banked, #3/2/2024#, CType(Nothing, Date?))}
    End Function

    ''' <summary>
    ''' Links the payment to each invoice with an amount of 10, so one invoice gives a single link
    ''' and several invoices give one link each.
    ''' </summary>
    Private Shared Sub Pays(uow As UnitOfWork, payment As GeneralLedger, ParamArray invoices As GeneralLedger())
        For Each invoice In invoices
            Dim link As New GeneralLedgerPayment(uow) With {.GLGUID = payment, .GLPaymentForGLGUID = invoice, .AmountPaid = 10D}
        Next
    End Sub

    ''' <summary>
    ''' Every test reports the range 3/1/2024 to 3/10/2024; the tests below show that choice 0 lists
    ''' all payments, 1 the unbanked ones and 2 the banked ones.
    ''' </summary>
    Private Shared Function Fill(view As IBankingReport, choice As Integer) As BankingReportPresenter
        Dim presenter As New BankingReportPresenter(view)
        presenter.FillBankingReportList(#3/1/2024#, #3/10/2024#, choice)
        Return presenter
    End Function

    Private Shared Function Column(view As IBankingReport, name As String) As Object()
        ' Reads back the table the presenter assigned to the substitute's PaymentsList property,
        ' since NSubstitute returns the value last set on a property.
        Return view.PaymentsList.Rows.Cast(Of DataRow).Select(Function(r) r(name)).ToArray()
    End Function

    <Fact>
    Public Sub ListsPaymentsOfTheRangeWithTheInvoicesTheyPay()
        LogIn(5, 1016)
        Dim uow = NewUow()
        ' Both ends of the range count: 9 AM on the first day and 5 PM on the last day are inside,
        ' while the entries of 3/11 and 2/29 fall outside.
        Dim p1 = Ledger(uow, 1, 1, #3/1/2024 9:00:00 AM#), p2 = Ledger(uow, 1, 2, #3/10/2024 5:00:00 PM#)
        Ledger(uow, 1, 3, #3/11/2024 8:00:00 AM#)
        Ledger(uow, 1, 4, #2/29/2024 8:00:00 AM#)
        Pays(uow, p1, Ledger(uow, 2, 100, #2/1/2024#))
        Pays(uow, p2, Ledger(uow, 2, 101, #2/1/2024#), Ledger(uow, 2, 102, #2/1/2024#))
        uow.CommitChanges()
        Dim view = Substitute.For(Of IBankingReport)()

        Fill(view, 0)

        Assert.Equal(New Object() {1, 2}, Column(view, "GLID"))
        ' A payment for one invoice shows that invoice's GLID as text, and a payment linked to two
        ' invoices shows "Multiple" instead.
        Assert.Equal(New Object() {"100", "Multiple"}, Column(view, "InvoiceID"))
        view.DidNotReceive().ShowFlyout()
    End Sub

    <Fact>
    Public Sub ChoosesNotBankedOrBankedPayments()
        LogIn(5, 1016)
        Dim uow = NewUow()
        Ledger(uow, 1, 1, #3/2/2024#, banked:=True)
        Ledger(uow, 1, 2, #3/3/2024#)
        uow.CommitChanges()
        Dim view = Substitute.For(Of IBankingReport)()

        Fill(view, 1)
        Assert.Equal(New Object() {2}, Column(view, "GLID"))
        Fill(view, 2)
        Assert.Equal(New Object() {1}, Column(view, "GLID"))
    End Sub

    <Fact>
    Public Sub UserWithoutPermission1016SeesOnlyOwnPayments()
        LogIn(5)
        Dim uow = NewUow()
        Ledger(uow, 1, 1, #3/2/2024#)
        Ledger(uow, 1, 2, #3/3/2024#, practitioner:=6)
        Ledger(uow, 1, 3, #3/4/2024#, banked:=True)
        uow.CommitChanges()
        Dim view = Substitute.For(Of IBankingReport)()
        view.UserID.Returns(5)

        ' Without permission 1016 only practitioner 5's entries 1 and 3 appear, and choice 1 then
        ' drops the banked entry 3. Each fill shows the flyout once, hence the two calls.
        Fill(view, 0)
        Assert.Equal(New Object() {1, 3}, Column(view, "GLID"))
        Fill(view, 1)
        Assert.Equal(New Object() {1}, Column(view, "GLID"))
        view.Received(2).ShowFlyout()
    End Sub

    <Fact>
    Public Sub SaveMarksEditedPaymentsBankedOrUnbanked()
        LogIn(5, 1016)
        Dim uow = NewUow()
        Dim unbanked = Ledger(uow, 1, 1, #3/2/2024#), banked = Ledger(uow, 1, 2, #3/3/2024#, banked:=True)
        uow.CommitChanges()
        Dim view = Substitute.For(Of IBankingReport)()
        Dim presenter = Fill(view, 0)

        ' Rows come in GLID order 1, 2, so row 0 is the unbanked entry and row 1 the banked one.
        ' Setting a date banks a payment, and clearing it to DBNull unbanks it.
        view.PaymentsList.Rows(0)("GLPaymentBankedDate") = #3/12/2024 3:30:00 PM#
        view.PaymentsList.Rows(1)("GLPaymentBankedDate") = DBNull.Value
        presenter.Save()

        ' A second unit of work reads the saved values from the database rather than reusing the
        ' objects of the first one.
        Dim check = NewUow()
        Dim nowBanked = check.GetObjectByKey(Of GeneralLedger)(unbanked.GLGUID), nowUnbanked = check.GetObjectByKey(Of GeneralLedger)(banked.GLGUID)
        Assert.True(nowBanked.GLPaymentBanked)
        ' Only the date part is stored, so the 3:30 PM time is gone after saving.
        Assert.Equal(#3/12/2024#, nowBanked.GLPaymentBankedDate.Value)
        Assert.False(nowUnbanked.GLPaymentBanked)
        Assert.Null(nowUnbanked.GLPaymentBankedDate)
    End Sub

    <Fact>
    Public Sub SaveThatTheDatabaseRefusesSaysSo()
        LogIn(5, 1016)
        Dim uow = NewUow()
        Ledger(uow, 1, 1, #3/2/2024#)
        uow.CommitChanges()
        Dim view = Substitute.For(Of IBankingReport)()
        Dim presenter = Fill(view, 0)
        ' The check constraint makes the database reject any row with glpaymentbanked set, so the
        ' save below has to fail.
        NewUow().ExecuteNonQuery("ALTER TABLE generalledger ADD CHECK (glpaymentbanked = 0)")

        view.PaymentsList.Rows(0)("GLPaymentBankedDate") = #3/12/2024#
        Using boxes As New MessageBoxes(System.Windows.Forms.DialogResult.OK)
            presenter.Save()
            ' The failure is reported as exactly one message box whose text names the rejected
            ' column.
            Assert.Contains("glpaymentbanked", boxes.Texts.Single())
        End Using
    End Sub

End Class
