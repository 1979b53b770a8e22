Imports vellaLix.Data

Public Class BillingCreditTests
    Inherits DatabaseTest

    <Fact>
    Public Sub CreditAllocatedToAnInvoiceLeavesItPartlyPaid()
        Dim uow = NewUow()
        Dim client As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1, .ClientPractitionerID = 7}
        Dim invoice As New GeneralLedger(uow) With {.Client = client, .GLID = 1, .GLTransactionTypeID = 2, .GLAmount = 110D, .InvoiceStatus = 1}
        Dim line As New InvoicesItems(uow) With {.GeneralLedger = invoice, .ItemQuantity = 1, .InvoiceItemSellPrice = 100D, .ItemGSTAmount = 10D}
        uow.CommitChanges()
        Dim view = Substitute.For(Of ICreditView)()
        view.Credit = New GeneralLedger(NewUow())
        view.ClientGUID.Returns(client.ClientGUID)
        view.CurrentUser.Returns(5)
        view.LocationID.Returns(2)
        view.CreditAmount.Returns(80D)

        Dim presenter As New CreditPresenter(view)
        presenter.CreateNewCredit()
        presenter.CreditRow.GLAmount = 80D
        presenter.SaveCredit()
        presenter.GetClientOutstandingInvoices(client.ClientGUID)
        presenter.GetInvoicesToBeCreditedList()
        presenter.AddInvoice(view.ClientOutstandingInvoices.Tables(0).Rows(0))
        presenter.SaveCreditDetail(view.InvoicesCredited)

        Dim check = NewUow()
        Dim credit = check.FindObject(Of GeneralLedger)(CriteriaOperator.Parse("GLTransactionTypeID = 4"))
        Assert.Equal(80D, credit.GLAmount)
        Assert.Equal(2, credit.GLLocationID)
        Assert.Equal(7, credit.GLPractitionerID)
        Dim saved = check.GetObjectByKey(Of GeneralLedger)(invoice.GLGUID)
        Assert.Equal(InvoiceStatus.Partial, saved.InvoiceStatus)
        Assert.Equal(30D, saved.InvoiceBalanceOwing)
        Assert.Equal(credit.GLGUID, saved.GeneralLedgerPayments.Single().GLGUID.GLGUID)
    End Sub

End Class
