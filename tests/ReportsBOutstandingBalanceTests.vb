Imports vellaLix.Data

''' <summary>
''' Checks OutstandingBalanceSummaryPresenter's balances per client and how permission 1016 widens
''' the clients shown beyond the user's demographics access.
''' </summary>
Public Class ReportsBOutstandingBalanceTests
    Inherits DatabaseTest
    Implements IDisposable

    Private _view As IOutstandingBalanceSummary = Substitute.For(Of IOutstandingBalanceSummary)()
    ''' <summary>
    ''' Maps GUIDs to first names so Balances can print readable results.
    ''' </summary>
    Private _names As New Dictionary(Of Guid, String)
    Private _role As Role

    ' Ann owes 100 - 30 + refund 5 = 75; Bob owes 30; Cat owes 10 (her deleted and voided invoices
    ' don't count); Dan paid in full. User 5 has demographics access to all but Bob.
    Public Sub New()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        Dim bob As New Client(uow) With {.FirstName = "Bob", .ClientEntryTypeID = 1}
        Dim cat As New Client(uow) With {.FirstName = "Cat", .ClientEntryTypeID = 1}
        Dim dan As New Client(uow) With {.FirstName = "Dan", .ClientEntryTypeID = 1}
        ' Arguments are client, transaction type, amount and invoice status; no GLID or date is
        ' set.
        Dim gl = Sub(c As Client, type As Integer, amount As Decimal, status As Integer)
                     Dim x As New GeneralLedger(uow) With {.Client = c, .GLTransactionTypeID = type, .GLAmount = amount, .InvoiceStatus = status}
                 End Sub
        gl(ann, 2, 100D, 2) : gl(ann, 1, 30D, 3) : gl(ann, 3, 5D, 3)
        gl(bob, 2, 50D, 2) : gl(bob, 1, 20D, 3)
        ' Cat's three invoices carry statuses 1, 5 and 6.
        gl(cat, 2, 10D, 1) : gl(cat, 2, 40D, 5) : gl(cat, 2, 60D, 6)
        gl(dan, 2, 50D, 3) : gl(dan, 1, 50D, 3)
        _role = New Role(uow)
        uow.CommitChanges()
        Dim user As New Users(uow) With {.UserID = 5, .RoleID = _role.RoleID}
        For Each c In {ann, bob, cat, dan}
            ' Bob alone gets Demographics 0; the other three get 1.
            Dim a As New ClientAccess(uow) With {.Client = c, .User = user, .Demographics = If(c Is bob, 0, 1)}
        Next
        uow.CommitChanges()
        For Each c In {ann, bob, cat, dan}
            _names.Add(c.ClientGUID, c.FirstName)
        Next
        ' The stored UserID and view.UserID both point at user 5; Dispose clears the stored value.
        MPLicense.Config.SetRegistryValue("UserID", "5")
        _view.UserID.Returns(5)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MPLicense.Config.SetRegistryValue("UserID", "")
    End Sub

    ''' <summary>
    ''' Sorts ascending by Outstanding and prints two decimals, e.g. "Cat 10.00, Bob 30.00".
    ''' </summary>
    Private Function Balances(list As ICollection(Of vwOutstandingBalance)) As String
        Return String.Join(", ", list.OrderBy(Function(b) b.Outstanding).Select(Function(b) $"{_names(b.ClientGUID)} {b.Outstanding:0.00}"))
    End Function

    <Fact>
    Public Sub OutstandingBalanceSummaryListsEveryClientThatOwes()
        Dim uow = NewUow()
        ' Permission 1016 is added to user 5's role, looked up in a fresh unit of work by its key.
        Dim allBalances As New RolePermissions(uow) With {.Role = uow.GetObjectByKey(Of Role)(_role.RoleID), .Permissions = New Permission(uow) With {.PermissionID = 1016}, .Permitted = True}
        uow.CommitChanges()

        Dim presenter As New OutstandingBalanceSummaryPresenter(_view)

        ' All four clients are expected in the client list here, Bob included.
        _view.Received().ClientList = Arg.Is(Of ICollection(Of UserVisibleClientList))(Function(l) l.Count = 4)
        ' Dan, at a zero balance, is expected to be absent.
        Assert.Equal("Cat 10.00, Bob 30.00, Ann 75.00", Balances(presenter.GetOutstandingBalance()))
        _view.DidNotReceive().ShowFlyout()
    End Sub

    <Fact>
    Public Sub OutstandingBalanceSummaryWithoutPermissionKeepsTheUsersClients()
        Dim list = New OutstandingBalanceSummaryPresenter(_view).GetOutstandingBalance()

        ' Without permission 1016, Bob drops out because his Demographics is 0, and a single
        ' flyout is shown.
        Assert.Equal("Cat 10.00, Ann 75.00", Balances(list))
        _view.Received(1).ShowFlyout()
    End Sub

End Class
