Imports vellaLix.Data

Public Class BillingOutstandingBalanceTests
    Inherits DatabaseTest
    Implements IDisposable

    ' Ann: invoice 100.00 and payment 30.00 ten days ago, invoice 20.00 a hundred days ago.
    ' Bob: invoice 40.00 and a refund of 10.00 (of an earlier credit) 45 days ago, no payment.
    ' Cat: invoice 25.00 paid in full five days ago, invoice 8.00 today.
    ' Dan: invoice 30.00 and a refund of 5.00 120 days ago, no payment. User 9 sees every client.
    Public Sub New()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        Dim bob As New Client(uow) With {.FirstName = "Bob", .ClientEntryTypeID = 1}
        Dim cat As New Client(uow) With {.FirstName = "Cat", .ClientEntryTypeID = 1}
        Dim dan As New Client(uow) With {.FirstName = "Dan", .ClientEntryTypeID = 1}
        Dim gl = Sub(c As Client, type As Integer, amount As Decimal, daysAgo As Integer)
                     Dim x As New GeneralLedger(uow) With {.Client = c, .GLTransactionTypeID = type, .GLAmount = amount, .InvoiceStatus = 1,
                         .GLTransactionDateTime = Today.AddDays(-daysAgo)}
                 End Sub
        gl(ann, 2, 100D, 10) : gl(ann, 1, 30D, 10) : gl(ann, 2, 20D, 100)
        gl(bob, 2, 40D, 45) : gl(bob, 3, 10D, 45)
        gl(cat, 2, 25D, 5) : gl(cat, 1, 25D, 5) : gl(cat, 2, 8D, 0)
        gl(dan, 2, 30D, 120) : gl(dan, 3, 5D, 120)
        uow.CommitChanges()
        LogIn(NewUow(), 9, PermissionCodes.AllClients)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MPLicense.Config.SetRegistryValue("UserID", "")
    End Sub

    <Fact>
    Public Sub OutstandingBalanceAgesEachClientsBalanceBy30_60_90Days()
        Dim view = Substitute.For(Of IOutstandingBalance)()
        Dim table = New OutstandingBalancePresenter(view).GetOutstandingBalance(MPLicense.Config.getDBCommand(), 1)

        Dim names = New XPCollection(Of Client)(NewUow()).ToDictionary(Function(c) c.ClientGUID, Function(c) c.FirstName)
        Dim cell = Function(r As DataRow, col As String) If(IsDBNull(r(col)), "-", CDec(r(col)).ToString("0"))
        Assert.Equal("Ann 90 (70 - - 20), Bob 50 (- 50 - -), Cat 8 (8 - - -), Dan 35 (- - - 35)", String.Join(", ", table.Rows.Cast(Of DataRow).
            Select(Function(r) $"{names(r("ClientGUID"))} {cell(r, "Outstanding")} ({cell(r, "0_30")} {cell(r, "31_60")} {cell(r, "61_90")} {cell(r, "Over90")})").OrderBy(Function(s) s)))
        view.DidNotReceive().ShowFlyout()
    End Sub

End Class
