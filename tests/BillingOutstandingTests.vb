Imports vellaLix.Data

Public Class BillingOutstandingTests
    Inherits DatabaseTest
    Implements IDisposable

    Private ReadOnly _view As IOutstandingInvoices = Substitute.For(Of IOutstandingInvoices)()

    ' Invoices 1 (unpaid), 2 (part paid) and 3 (paid) of Ann, 4 (voided) of Ann and 5 (unpaid) of Bob,
    ' whom user 5 may not see; a quote of 50.00 doesn't count.
    Public Sub New()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        Dim bob As New Client(uow) With {.FirstName = "Bob", .ClientEntryTypeID = 1}
        ' Creates a ledger record and, for a positive paid amount, a payment link to it, so
        ' balances come from links and not from a stored figure.
        Dim gl = Function(c As Client, type As Integer, id As Integer, amount As Decimal, status As Integer, paid As Decimal)
                     Dim x As New GeneralLedger(uow) With {.Client = c, .GLTransactionTypeID = type, .GLID = id, .GLAmount = amount, .InvoiceStatus = status}
                     If paid > 0 Then
                         Dim p As New GeneralLedgerPayment(uow) With {.GLPaymentForGLGUID = x, .AmountPaid = paid}
                     End If
                     Return x
                 End Function
        gl(ann, 2, 1, 110D, 1, 0) : gl(ann, 2, 2, 110D, 1, 60D) : gl(ann, 2, 3, 110D, 3, 110D)
        gl(ann, 2, 4, 110D, 5, 0) : gl(bob, 2, 5, 40D, 1, 0) : gl(ann, 5, 6, 50D, 4, 0)
        Dim user As New Users(uow) With {.UserID = 5}
        ' User 5 is given access to Ann only.
        Dim access As New ClientAccess(uow) With {.Client = ann, .User = user, .Demographics = 1}
        uow.CommitChanges()
        _view.UserID.Returns(5)
    End Sub

    ''' <summary>
    ''' Clears the UserID a test may have set, since each test here depends on which user is
    ''' current.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        MPLicense.Config.SetRegistryValue("UserID", "")
    End Sub

    Private Function Owing() As String
        ' Select with an empty filter and the sort GLID orders the rows by invoice number before
        ' formatting.
        Return String.Join(", ", New OutstandingInvoicesPresenter(_view).GetOutstandingInvoices().Select("", "GLID").
                           Select(Function(r) $"{r("GLID")}: {r("OutstandingBalance"):0.00}"))
    End Function

    <Fact>
    Public Sub OutstandingInvoicesListsEveryUnpaidBalance()
        LogIn(NewUow(), 9, PermissionCodes.AllClients)
        ' Voided 4, fully paid 3 (110 - 110 = 0) and quote 6 are left out, and 2 shows 110 - 60 =
        ' 50.
        Assert.Equal("1: 110.00, 2: 50.00, 5: 40.00", Owing())
        _view.DidNotReceive().ShowFlyout()
    End Sub

    <Fact>
    Public Sub OutstandingInvoicesWithoutPermissionKeepsTheUsersClients()
        ' Setting UserID directly, without the AllClients login, limits the list to Ann's invoices
        ' and shows the flyout.
        MPLicense.Config.SetRegistryValue("UserID", "5")
        Assert.Equal("1: 110.00, 2: 50.00", Owing())
        _view.Received().ShowFlyout()
    End Sub

End Class
