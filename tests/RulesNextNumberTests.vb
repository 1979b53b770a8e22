Imports vellaLix.Data

Public Class RulesNextNumberTests
    Inherits DatabaseTest

    ''' <summary>
    ''' The logged-in user and client made by ArrangeClient, which each test calls first because the
    ''' helpers below read both.
    ''' </summary>
    Private _user As Users
    Private _client As Client

    Private Sub ArrangeClient()
        Dim uow = NewUow()
        _user = LogIn(uow, 5)
        _client = New Client(uow) With {.FirstName = "Ann", .LastName = "Lee", .ClientEntryTypeID = 1, .ClientPractitionerID = 5}
        uow.CommitChanges()
    End Sub

    ''' <summary>Creates and saves a blank invoice at the location, as the invoice screen does; returns its number.</summary>
    Private Function NewInvoice(locationID As Integer) As InvoicePresenter
        ' The presenter reads the client, user, transaction type and client type from this
        ' substitute. CreateNewInvoice must run before SaveInvoice, and callers read InvoiceID
        ' only after the save.
        Dim view = Substitute.For(Of IInvoice)()
        view.ClientGUIDToBeCharged.Returns(_client.ClientGUID)
        view.CurrentUser.Returns(_user)
        view.TransactionTypeID.Returns(CInt(TransactionType.Invoice))
        view.ClientEntryTypeID.Returns(ApplicationEnums.ClientType.Client)
        Dim presenter As New InvoicePresenter(view)
        presenter.CreateNewInvoice(locationID)
        presenter.SaveInvoice()
        Return presenter
    End Function

    ''' <summary>
    ''' Lists each committed ledger row of the type as "location:number", read through a fresh unit
    ''' of work. The sort is by string, so number 8 at location 1 lists before number 7 at location
    ''' 2.
    ''' </summary>
    Private Shared Function StoredNumbers(type As TransactionType) As String()
        Return New XPCollection(Of GeneralLedger)(NewUow(), GeneralLedger.Fields.GLTransactionTypeID = CInt(type)).
            Select(Function(g) g.GLLocationID & ":" & g.GLID).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub InvoiceNumbersFollowTheHighestAndAreNeverHandedOutTwice()
        ArrangeClient()
        Dim uow = NewUow()
        ' An earlier invoice number 7 already sits at location 2. With numbering shared across
        ' locations, the next invoice at location 1 must take 8 and the one after, at location 2,
        ' takes 9.
        Dim old As New GeneralLedger(uow) With {.GLID = 7, .GLTransactionTypeID = TransactionType.Invoice, .GLLocationID = 2}
        uow.CommitChanges()

        Assert.Equal({8, 9}, {NewInvoice(1).InvoiceID, NewInvoice(2).InvoiceID})
        Assert.Equal({"1:8", "2:7", "2:9"}, StoredNumbers(TransactionType.Invoice))
    End Sub

    <Fact>
    Public Sub InvoiceNumbersRunPerLocationWhenTheOptionIsSet()
        ArrangeClient()
        ' With this option each location keeps its own counter, so invoices at locations 1, 2, 1
        ' get 1, 1, 2.
        MPLicense.Config.setDBOptionValue("InvoiceNumberingPerLocation", "True")
        Assert.Equal({1, 1, 2}, {NewInvoice(1).InvoiceID, NewInvoice(2).InvoiceID, NewInvoice(1).InvoiceID})
        Assert.Equal({"1:1", "1:2", "2:1"}, StoredNumbers(TransactionType.Invoice))
    End Sub

    <Fact>
    Public Sub DeletingTheLastInvoiceGivesItsNumberBackAndAnEarlierOneLeavesTheCounterAlone()
        ArrangeClient()
        Dim first = NewInvoice(1)
        NewInvoice(1)
        ' Deleting invoice 1 while 2 exists leaves the counter alone, so the next is 3. Deleting
        ' 3, the highest, hands 3 out again, leaving ledger numbers 2 and 3.
        Assert.True(first.DeleteInvoice(True))
        Dim third = NewInvoice(1)
        Assert.Equal(3, third.InvoiceID)
        Assert.True(third.DeleteInvoice(True))
        Assert.Equal(3, NewInvoice(1).InvoiceID)
        Assert.Equal({"1:2", "1:3"}, StoredNumbers(TransactionType.Invoice))
    End Sub

    Private Function NewPaymentPresenter(locationID As Integer) As PaymentPresenter
        Dim view = Substitute.For(Of IPaymentView)()
        view.ClientGUID.Returns(_client.ClientGUID)
        view.CurrentUser.Returns(_user)
        view.LocationID.Returns(locationID)
        Return New PaymentPresenter(view)
    End Function

    <Fact>
    Public Sub PaymentAndRefundNumbersAreNeverHandedOutTwice()
        ArrangeClient()
        ' With the option off, payments at locations 1 and 2 share one counter and get 1 and 2.
        Dim payments = {NewPaymentPresenter(1), NewPaymentPresenter(2)}
        For Each p In payments
            p.CreateNewPayment()
            p.SavePayment()
        Next
        Assert.Equal({"1:1", "2:2"}, StoredNumbers(TransactionType.Payment))

        ' Refunds count apart from payments: both are at location 1 and get 1 and 2 even though
        ' payment numbers 1 and 2 are taken. CreateNewRefund returns the number it assigned.
        Dim refunds = payments.Select(Function(p) p.CreateNewRefund(New PaymentDetails With {.GLRecord = New GeneralLedger(p.uow), .Amount = 5, .LocationID = 1})).ToArray()
        Assert.Equal({1, 2}, refunds)
        Assert.Equal({"1:1", "1:2"}, StoredNumbers(TransactionType.Refund))
    End Sub

    <Fact>
    Public Sub PaymentAndRefundNumbersRunPerLocationWhenTheOptionIsSet()
        ArrangeClient()
        MPLicense.Config.setDBOptionValue("InvoiceNumberingPerLocation", "True")
        Dim payments = {1, 2, 1}.Select(Function(l) NewPaymentPresenter(l)).ToArray()
        For Each p In payments
            p.CreateNewPayment()
            p.SavePayment()
        Next
        Assert.Equal({"1:1", "1:2", "2:1"}, StoredNumbers(TransactionType.Payment))

        For Each p In payments
            ' Each refund is placed at its own payment's location, so refunds number per location
            ' as the payments did.
            p.CreateNewRefund(New PaymentDetails With {.GLRecord = New GeneralLedger(p.uow), .Amount = 5, .LocationID = p.PaymentRow.GLLocationID})
        Next
        Assert.Equal({"1:1", "1:2", "2:1"}, StoredNumbers(TransactionType.Refund))
    End Sub

End Class
