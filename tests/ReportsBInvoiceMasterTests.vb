Imports vellaLix.Data

''' <summary>
''' Checks that InvoiceMasterPresenter loads the chosen client's ledger and, for ordinary clients
''' only, the third-party invoices whose items reference that client.
''' </summary>
Public Class ReportsBInvoiceMasterTests
    Inherits DatabaseTest

    Private _view As IInvoiceMaster = Substitute.For(Of IInvoiceMaster)()
    ''' <summary>
    ''' Every TransactionList assignment is appended, so a test can inspect the initial load and
    ''' each reload in order.
    ''' </summary>
    Private _transactions As New List(Of ICollection(Of Transactions))

    ' Ann: invoice 1 (1 March), payment 2 (2 March), voided invoice 3 (3 March); Bob: invoice 4. The
    ' agency (a third party) has invoice 5 with an item for Ann and invoice 6 with one for Bob.
    Public Sub New()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        Dim bob As New Client(uow) With {.FirstName = "Bob", .ClientEntryTypeID = 1}
        Dim agency As New Client(uow) With {.FirstName = "NDIA", .ClientEntryTypeID = 3}
        ' Amount and date derive from the GLID: GLID 2 gives 20 and a date one day after the
        ' first, so ordering and amounts can be checked by ID alone.
        Dim gl = Function(c As Client, glid As Integer, type As Integer, status As Integer)
                     Return New GeneralLedger(uow) With {.Client = c, .GLID = glid, .GLTransactionTypeID = type, .InvoiceStatus = status,
                                                         .GLAmount = 10D * glid, .GLTransactionDateTime = #3/1/2024#.AddDays(glid - 1)}
                 End Function
        ' Arguments are client, GLID, transaction type and invoice status.
        gl(ann, 1, 2, 1) : gl(ann, 2, 1, 3) : gl(ann, 3, 2, 6) : gl(bob, 4, 2, 1)
        ' The agency's invoices reach Ann and Bob only through InvoiceItemReferencedClientGUID on
        ' their items.
        Dim forAnn As New InvoicesItems(uow) With {.GeneralLedger = gl(agency, 5, 2, 1), .InvoiceItemReferencedClientGUID = ann.ClientGUID}
        Dim forBob As New InvoicesItems(uow) With {.GeneralLedger = gl(agency, 6, 2, 1), .InvoiceItemReferencedClientGUID = bob.ClientGUID}
        uow.CommitChanges()
        _view.ClientGUID.Returns(ann.ClientGUID)
        _view.TransactionList = Arg.Do(Of ICollection(Of Transactions))(Sub(l) _transactions.Add(l))
    End Sub

    Private Function GLIDs(list As ICollection(Of Transactions)) As Integer()
        Return list.Select(Function(t) t.GLID).ToArray()
    End Function

    <Fact>
    Public Sub InvoiceMasterShowsTheClientsLedgerAndThirdPartyInvoices()
        _view.ClientEntryTypeID.Returns(ApplicationEnums.ClientType.Client)
        Dim thirdParty As XPView = Nothing
        _view.ClientThirdPartyInvoices = Arg.Do(Of XPView)(Sub(v) thirdParty = v)
        Dim types As DataTable = Nothing
        _view.TransactionTypeList = Arg.Do(Of DataTable)(Sub(t) types = t)
        Utils.SetAllowInvoicePriceEditing(True)

        ' The constructor alone is expected to fill every list on the view; no load method is
        ' called.
        Dim presenter As New InvoiceMasterPresenter(New UOWBPA(XpoDefault.DataLayer), _view)

        ' Ann's GLID 3 (status 6), Bob's invoice and the agency's invoices are all expected to be
        ' left out of the default load.
        Assert.Equal({1, 2}, GLIDs(_transactions.Single()))
        Assert.Equal({10D, 20D}, _transactions.Single().Select(Function(t) t.GLAmount))
        ' Only invoice 5 is expected, because its item references Ann while invoice 6's references
        ' Bob.
        Assert.Equal(5, thirdParty.Cast(Of ViewRecord)().Single()("GLID"))
        Assert.Equal("I P R Q", String.Join(" ", types.Rows.Cast(Of DataRow)().Select(Function(r) r("TType"))))
        _view.Received().AllowInvoiceItemPriceEdit = True
        ' The invoice status list is expected to hold six entries.
        _view.Received().InvoiceStatusList = Arg.Is(Of XPCollection(Of InvoiceStatus))(Function(c) c.Count = 6)
    End Sub

    <Fact>
    Public Sub ReloadTransactionsFollowsTheDeletedVoidedSettingAndThirdPartiesGetNoThirdPartyInvoices()
        _view.ClientEntryTypeID.Returns(ApplicationEnums.ClientType.ThirdParty)
        Dim presenter As New InvoiceMasterPresenter(New UOWBPA(XpoDefault.DataLayer), _view)
        ' Stubbed after construction, so the constructor's load (index 0) sees the default and
        ' only ReloadTransactions (index 1) sees True.
        _view.ShowDeletedVoidedTransactions.Returns(True)

        presenter.ReloadTransactions()

        Assert.Equal({1, 2}, GLIDs(_transactions(0)))
        ' With the setting on, GLID 3 with status 6 is also listed.
        Assert.Equal({1, 2, 3}, GLIDs(_transactions(1)))
        _view.DidNotReceive().ClientThirdPartyInvoices = Arg.Any(Of XPView)()
    End Sub

End Class
