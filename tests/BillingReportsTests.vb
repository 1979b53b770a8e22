Imports vellaLix.Data

''' <summary>
''' IDisposable is implemented so Dispose runs after each test and undoes the login done in the
''' constructor.
''' </summary>
Public Class BillingReportsTests
    Inherits DatabaseTest
    Implements IDisposable

    Private ReadOnly _ann As Guid
    ''' <summary>
    ''' Both date bounds of the reports use today's date in this text form, and every seeded row is
    ''' stamped with Now, so each one falls inside the range.
    ''' </summary>
    Private ReadOnly _today As String = Today.ToString("yyyy.MM.dd")

    ' Ann Lee: invoice 1 (110.00) paid by payments 1 (60.00) and 2 (50.00); invoice 2 (40.00) paid by
    ' payment 3; invoice 3 voided; quote 4 (50.00). Everything dated today. User 9 sees every client.
    Public Sub New()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee", .ClientEntryTypeID = 1}
        ' Creates a ledger row for the client, with one line item whose quantity is 1 and whose
        ' price is the full amount, so item totals equal GLAmount.
        Dim gl = Function(type As Integer, id As Integer, amount As Decimal, status As Integer)
                     Dim x As New GeneralLedger(uow) With {.Client = ann, .GLTransactionTypeID = type, .GLID = id, .GLAmount = amount,
                         .InvoiceStatus = status, .GLTransactionDateTime = Now}
                     Dim line As New InvoicesItems(uow) With {.GeneralLedger = x, .ItemQuantity = 1, .InvoiceItemSellPrice = amount}
                     Return x
                 End Function
        ' Creates a payment row (type 1, status 3) and links it to the given invoice through
        ' GeneralLedgerPayment, with AmountPaid equal to the whole payment.
        Dim pay = Sub(id As Integer, amount As Decimal, invoice As GeneralLedger)
                      Dim link As New GeneralLedgerPayment(uow) With {.GLGUID = New GeneralLedger(uow) With {.Client = ann, .GLTransactionTypeID = 1,
                          .GLID = id, .GLAmount = amount, .InvoiceStatus = 3, .GLTransactionDateTime = Now}, .GLPaymentForGLGUID = invoice, .AmountPaid = amount}
                  End Sub
        ' Invoices are type 2; the voided invoice has status 6 and the quote is type 5 with status
        ' 4, matching the scenario described above.
        Dim one = gl(2, 1, 110D, 3), two = gl(2, 2, 40D, 3)
        pay(1, 60D, one) : pay(2, 50D, one) : pay(3, 40D, two)
        gl(2, 3, 70D, 6) : gl(5, 4, 50D, 4)
        uow.CommitChanges()
        _ann = ann.ClientGUID
        ' Logging in as user 9 with the all-clients permission keeps the seeded client visible to
        ' the searches and reports.
        LogIn(NewUow(), 9, PermissionCodes.AllClients)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Blanks the stored UserID after each test, so the login from the constructor does not
        ' carry over.
        MPLicense.Config.SetRegistryValue("UserID", "")
    End Sub

    <Fact>
    Public Sub InvoiceSearchFindsEveryTransactionWithTheNumber()
        Dim view = Substitute.For(Of IInvoiceSearch)()
        Dim found As DataTable = Nothing
        ' Arg.Do captures whatever table the presenter assigns to the view, so the result can be
        ' inspected after the search.
        view.GeneralLedgerList = Arg.Do(Of DataTable)(Sub(t) found = t)
        ' Number 2 is both the GLID of payment 2 (50.00) and of invoice 2 (40.00), so both rows
        ' come back; sorted by type, the payment row shows the first-last name and the invoice row
        ' the last-first name.
        Call New InvoiceSearchPresenter(view).GetTransactions(2)
        Assert.Equal("1 50.00 Ann Lee, 2 40.00 Lee, Ann", String.Join(", ", found.Select("", "GLTransactionTypeID").
            Select(Function(r) $"{r("GLTransactionTypeID")} {r("GLAmount"):0.00} {r(If(r("GLTransactionTypeID") = 1, "ClientFirstLastName", "ClientLastFirstName"))}")))
    End Sub

    <Fact>
    Public Sub QuotesListsTheQuotesOfTheDates()
        Dim view = Substitute.For(Of IQuotes)()
        view.FromDate = _today : view.ToDate = _today
        ' Only the type-5 quote dated today is returned, with one line item counted in
        ' NoClaimItems.
        Call New QuotesPresenter(view).FillQuoteList()
        Dim quote = view.QuoteList.Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(4, quote("GLID"))
        Assert.Equal(50D, quote("GLAmount"))
        Assert.Equal("Lee", quote("LastName"))
        Assert.Equal(1L, CLng(quote("NoClaimItems")))
    End Sub

    Private Function Transactions() As ITransactions
        Dim view = Substitute.For(Of ITransactions)()
        view.FromDate = _today : view.ToDate = _today
        Return view
    End Function

    <Fact>
    Public Sub TransactionsListsTheInvoicesWithTheirPayments()
        Dim view = Transactions()
        Call New TransactionsPresenter(view).FillInvoicesList(False)
        Dim invoices = view.TransactionList.Tables("Invoices").Select("", "InvoiceID")
        ' Invoice 1 was paid twice, so its PaymentID shows "Multiple*", while invoice 2 shows its
        ' single payment 3; the voided invoice and the quote are not listed.
        Assert.Equal("1 110.00 Multiple*, 2 40.00 3", String.Join(", ", invoices.Select(Function(r) $"{r("InvoiceID")} {r("InvoiceTotal"):0.00} {r("PaymentID")}")))
        ' The data set relates each invoice row to its payment rows through the "Payments"
        ' relation, and invoice 1 has two.
        Assert.Equal(2, invoices(0).GetChildRows("Payments").Length)
    End Sub

    <Fact>
    Public Sub TransactionsListsThePaymentsWithTheInvoicesTheyPaid()
        Dim view = Transactions()
        Call New TransactionsPresenter(view).FillPaymentsList(False)
        Dim payments = view.TransactionList.Tables("Payments").Select("", "GLID")
        Assert.Equal(3, payments.Length)
        ' Rows sorted by GLID put payment 3 last; through the "Invoices" relation its only parent
        ' is invoice 2.
        Assert.Equal(2, payments(2).GetChildRows("Invoices").Single()("InvoiceID"))
    End Sub

    <Fact>
    Public Sub TransactionsListsInvoicesAndPaymentsTogether()
        Dim view = Transactions()
        Call New TransactionsPresenter(view).FillExtendedInvoicesPaymentsList(False)
        Dim rows = view.TransactionList.Tables("ExtendedInvoicePayments").Rows.Cast(Of DataRow)
        ' The combined table leaves out the voided invoice and the quote, giving five rows;
        ' sorting the text makes the check independent of row order.
        Assert.Equal("Invoice 1, Invoice 2, Payment 1, Payment 2, Payment 3", String.Join(", ", rows.Select(Function(r) $"{r("TransactionType")} {r("GLID")}").OrderBy(Function(s) s)))
    End Sub

    <Fact>
    Public Sub TransactionsWithDeletedHiddenLeaveOutAVoidedInvoiceThatHasAPaymentAndItsVoidedPayment()
        Dim uow = NewUow()
        ' Adds a voided payment (status 6, GLID 4, so it does not clash with payments 1 to 3)
        ' linked to voided invoice 3, to check that a payment link does not bring the voided
        ' invoice back.
        Dim voided = uow.FindObject(Of GeneralLedger)(CriteriaOperator.Parse("GLID = 3 AND GLTransactionTypeID = 2"))
        Dim link As New GeneralLedgerPayment(uow) With {.GLGUID = New GeneralLedger(uow) With {.Client = voided.Client, .GLTransactionTypeID = 1,
            .GLID = 4, .GLAmount = 70D, .InvoiceStatus = 6, .GLTransactionDateTime = Now}, .GLPaymentForGLGUID = voided, .AmountPaid = 70D}
        uow.CommitChanges()

        Dim view = Transactions()
        Call New TransactionsPresenter(view).FillInvoicesList(False)
        ' With the same False argument, neither voided invoice 3 nor its voided payment 4 appears.
        Assert.Equal({1, 2}, view.TransactionList.Tables("Invoices").Select("", "InvoiceID").Select(Function(r) CInt(r("InvoiceID"))))
        Call New TransactionsPresenter(view).FillPaymentsList(False)
        Assert.Equal({1, 2, 3}, view.TransactionList.Tables("Payments").Select("", "GLID").Select(Function(r) CInt(r("GLID"))))
    End Sub

End Class
