Imports vellaLix.Data

Public Class BillingPaymentTests
    Inherits DatabaseTest

    Private ReadOnly _view As IPaymentView = Substitute.For(Of IPaymentView)()
    Private _client As Guid, _invoiceA As Guid, _invoiceB As Guid

    ' Ann (practitioner 7) owes two invoices of 110.00 each (100.00 + 10.00 GST).
    Public Sub New()
        Dim uow = NewUow()
        Dim client As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee", .ClientEntryTypeID = 1, .ClientPractitionerID = 7}
        ' Each invoice has one line of 100 plus 10 GST, totalling 110, and starts Unpaid.
        Dim invoice = Function(id As Integer)
                          Dim gl As New GeneralLedger(uow) With {.Client = client, .GLID = id, .GLTransactionTypeID = 2, .GLAmount = 110D,
                              .InvoiceStatus = InvoiceStatus.Unpaid, .GLTransactionDateTime = #2024-05-01#}
                          Dim line As New InvoicesItems(uow) With {.GeneralLedger = gl, .ItemQuantity = 1, .InvoiceItemSellPrice = 100D, .ItemGSTAmount = 10D}
                          Return gl
                      End Function
        Dim a = invoice(1), b = invoice(2)
        Dim user As New Users(uow) With {.UserID = 5, .UserFirstName = "Una", .UserLastName = "User"}
        uow.CommitChanges()
        _client = client.ClientGUID : _invoiceA = a.GLGUID : _invoiceB = b.GLGUID
        _view.ClientGUID.Returns(_client)
        _view.CurrentUser.Returns(user)
        _view.LocationID.Returns(2)
    End Sub

    <Fact>
    Public Sub PaymentAllocatedToInvoicesSavesItsNumberAndSetsTheInvoicesPaidOrUnpaid()
        Dim presenter As New PaymentPresenter(_view)
        ' The payment takes the next payment number and must be saved before the outstanding
        ' invoices are loaded and allocated.
        Dim id = presenter.CreateNewPayment()
        presenter.PaymentRow.GLAmount = 165D
        presenter.SavePayment()
        presenter.GetClientOutstandingInvoices(_client)
        presenter.GetInvoicesToBePaidList()
        ' Rows are sorted by InvoiceID, so invoice 1 takes 110 and invoice 2 the remaining 55 of
        ' the 165.
        For Each outstanding As DataRow In _view.ClientOutstandingInvoices.Tables(0).Select("", "InvoiceID")
            outstanding("Allocated") = If(outstanding("InvoiceID") = 1, 110D, 55D)
            Dim row = presenter.AddInvoice(outstanding)
            ' AddInvoice returns the row added to InvoicesToBePaid; only invoice 2's GST is set,
            ' so invoice 1's link carries 0.
            If outstanding("InvoiceID") = 2 Then row("PaidGSTAmount") = 5D
        Next
        presenter.SavePaymentDetail(_view.InvoicesToBePaid)
        presenter.SavePaymentDetail(_view.InvoicesToBePaid) ' saved again: the links now exist

        Dim uow = NewUow()
        Dim payment = uow.FindObject(Of GeneralLedger)(CriteriaOperator.Parse("GLTransactionTypeID = 1"))
        Assert.Equal(1, id)
        Assert.Equal(1, payment.GLID)
        Assert.Equal(165D, payment.GLAmount)
        Assert.Equal(2, payment.GLLocationID)
        ' The location comes from the view (2) and the practitioner from the client (7).
        Assert.Equal(7, payment.GLPractitionerID)
        Dim a = uow.GetObjectByKey(Of GeneralLedger)(_invoiceA), b = uow.GetObjectByKey(Of GeneralLedger)(_invoiceB)
        ' Invoice 1 is covered in full and is Paid; invoice 2 still owes 110 - 55 = 55 and stays
        ' Unpaid.
        Assert.Equal(InvoiceStatus.Paid, a.InvoiceStatus)
        Assert.Equal({110D, 0D}, {a.GeneralLedgerPayments.Single().AmountPaid, a.GeneralLedgerPayments.Single().GeneralLedgerPaymentGST})
        Assert.Equal(InvoiceStatus.Unpaid, b.InvoiceStatus)
        Assert.Equal(55D, b.InvoiceBalanceOwing)
        ' Single() here also shows that saving twice did not duplicate the links.
        Assert.Equal(5D, b.GeneralLedgerPayments.Single().GeneralLedgerPaymentGST)
        Assert.Equal(payment.GLGUID, b.GeneralLedgerPayments.Single().GLGUID.GLGUID)
    End Sub

End Class
