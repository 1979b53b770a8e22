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

        ' Order matters: the credit is created and saved before the outstanding invoices are
        ' loaded and the first one is allocated to it.
        Dim presenter As New CreditPresenter(view)
        presenter.CreateNewCredit()
        presenter.CreditRow.GLAmount = 80D
        presenter.SaveCredit()
        presenter.GetClientOutstandingInvoices(client.ClientGUID)
        presenter.GetInvoicesToBeCreditedList()
        presenter.AddInvoice(view.ClientOutstandingInvoices.Tables(0).Rows(0))
        presenter.SaveCreditDetail(view.InvoicesCredited)
        presenter.SaveCreditDetail(view.InvoicesCredited) ' saved again: the link now exists

        Dim check = NewUow()
        ' The credit (type 4) takes its location from the view (2) and its practitioner from the
        ' client's ClientPractitionerID (7).
        Dim credit = check.FindObject(Of GeneralLedger)(CriteriaOperator.Parse("GLTransactionTypeID = 4"))
        Assert.Equal(80D, credit.GLAmount)
        Assert.Equal(2, credit.GLLocationID)
        Assert.Equal(7, credit.GLPractitionerID)
        Dim saved = check.GetObjectByKey(Of GeneralLedger)(invoice.GLGUID)
        ' Crediting 80 against the 110 invoice leaves 110 - 80 = 30 owing, so the status is
        ' Partial, and the link carries no GST share.
        Assert.Equal(InvoiceStatus.Partial, saved.InvoiceStatus)
        Assert.Equal(30D, saved.InvoiceBalanceOwing)
        ' Single() also shows that the second SaveCreditDetail reused the existing link rather
        ' than adding another.
        Dim link = saved.GeneralLedgerPayments.Single()
        Assert.Equal({80D, 0D}, {link.AmountPaid, link.GeneralLedgerPaymentGST})
        Assert.Equal(credit.GLGUID, link.GLGUID.GLGUID)
        Assert.Equal(2, view.InvoicesCredited.Tables(0).Rows(0)("GLTransactionTypeID"))
    End Sub

    <Fact>
    Public Sub CreditsAreNumberedFromTheCreditCounterOverallAndPerLocation()
        Dim uow = NewUow()
        Dim client As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        uow.CommitChanges()
        ' Each call builds a new substitute view and presenter, so the numbers can come only from
        ' stored counters; it returns the number CreateNewCredit gave.
        Dim newCredit = Function(location As Integer)
                            Dim view = Substitute.For(Of ICreditView)()
                            view.Credit = New GeneralLedger(NewUow())
                            view.ClientGUID.Returns(client.ClientGUID)
                            view.LocationID.Returns(location)
                            Return New CreditPresenter(view).CreateNewCredit()
                        End Function
        Assert.Equal({1, 2}, {newCredit(2), newCredit(2)})
        ' From here credits are numbered per location, and ProcessNewID sets location 3's credit
        ' counter so its next credit is 41.
        MPLicense.Config.setDBOptionValue("InvoiceNumberingPerLocation", "True")
        Call New GeneralLedgerNextIDUpdater().ProcessNewID(TransactionType.Credit, 3, 41)
        Assert.Equal({41, 42}, {newCredit(3), newCredit(3)})
        ' All four credits are stored: location 2 kept the overall numbers 1 and 2, and location 3
        ' went on with 41 and 42; sorting the strings makes the check independent of load order.
        Assert.Equal({"2:1", "2:2", "3:41", "3:42"}, New XPCollection(Of GeneralLedger)(NewUow()).Select(Function(g) g.GLLocationID & ":" & g.GLID).OrderBy(Function(s) s).ToArray())
    End Sub

End Class
