Imports vellaLix.Data

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own committed client, a
''' payment numbered 1 with amount 100 and status 3, and user 5; only keys are kept, so later checks
''' reload through new units of work.
''' </summary>
Public Class BillingRefundTests
    Inherits DatabaseTest

    Private ReadOnly _user As Users
    Private ReadOnly _payment As Guid, _client As Guid

    ' Ann paid 100.00 (payment 1).
    Public Sub New()
        Dim uow = NewUow()
        Dim client As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        Dim payment As New GeneralLedger(uow) With {.Client = client, .GLID = 1, .GLTransactionTypeID = 1, .GLAmount = 100D, .InvoiceStatus = 3}
        _user = New Users(uow) With {.UserID = 5, .UserFirstName = "Una", .UserLastName = "User"}
        uow.CommitChanges()
        ' The GUIDs are read after CommitChanges, so they are the keys the tests later look up
        ' through separate units of work.
        _payment = payment.GLGUID : _client = client.ClientGUID
    End Sub

    ''' <summary>
    ''' The stubbed view must return the client and user before GetPayment runs, because the
    ''' presenter reads them while loading the payment and the tests check what it then pushes back
    ''' to the view.
    ''' </summary>
    Private Function OpenPayment(view As IPaymentView) As PaymentPresenter
        view.ClientGUID.Returns(_client)
        view.CurrentUser.Returns(_user)
        Dim presenter As New PaymentPresenter(view)
        presenter.GetPayment(_payment)
        Return presenter
    End Function

    ''' <summary>
    ''' Records a refund against the seeded payment through a throwaway view and returns the new
    ''' refund row's GUID, which the void test needs in order to reopen the refund.
    ''' </summary>
    Private Function Refund(amount As Decimal) As Guid
        Dim presenter = OpenPayment(Substitute.For(Of IPaymentView)())
        Dim details As New PaymentDetails With {.GLRecord = New GeneralLedger(presenter.uow) With {.GLTransactionDateTime = Today},
                                                .Amount = amount, .LocationID = 2, .PractitionerID = 7}
        presenter.CreateNewRefund(details)
        Return details.GLRecord.GLGUID
    End Function

    <Fact>
    Public Sub RefundPartOfAPaymentSavesTheNumberedRefundAndCountsItOnThePayment()
        Refund(30D)

        Dim uow = NewUow()
        ' Refunds are the ledger rows with transaction type 3; as the first refund it is numbered
        ' 1, and the histories of the refund and the payment each name the other.
        Dim saved = uow.FindObject(Of GeneralLedger)(CriteriaOperator.Parse("GLTransactionTypeID = 3"))
        Assert.Equal(1, saved.GLID)
        Assert.Equal(30D, saved.GLAmount)
        Assert.Equal(_client, saved.Client.ClientGUID)
        Assert.Contains("from Payment 1", saved.GLHistory)
        Assert.Contains("Refund 1 Added", uow.GetObjectByKey(Of GeneralLedger)(_payment).GLHistory)
        ' A second, fresh view is needed because the first one was consumed inside Refund;
        ' reopening the payment shows the presenter totals the refund (30) and lists exactly one.
        Dim view = Substitute.For(Of IPaymentView)()
        OpenPayment(view)
        view.Received().RefundAmount = 30D
        view.Received().RefundList = Arg.Is(Of XPDataView)(Function(l) l.Count = 1)
    End Sub

    <Fact>
    Public Sub VoidARefundMarksItVoidAndNotesItOnThePayment()
        Dim refundGuid = Refund(30D)
        Dim view = Substitute.For(Of IRefundView)()
        view.uow = New UOWBPA(XpoDefault.DataLayer)
        Dim presenter As New RefundPresenter(view) With {.LoggedInUser = _user}
        presenter.GetRefund(refundGuid)
        presenter.DeleteRefund()

        Dim uow = NewUow()
        ' Voiding keeps the row and sets its status to the void row status, so the key lookup
        ' still finds it.
        Assert.Equal(CInt(RowStatus.Void_RowStatus), uow.GetObjectByKey(Of GeneralLedger)(refundGuid).InvoiceStatus)
        Assert.Contains("Refund 1 Voided", uow.GetObjectByKey(Of GeneralLedger)(_payment).GLHistory)
        Dim paymentView = Substitute.For(Of IPaymentView)()
        OpenPayment(paymentView)
        ' After the void, the payment's refund total falls back from 30 to 0, so voided refunds
        ' are left out of the sum.
        paymentView.Received().RefundAmount = 0D
    End Sub

End Class
