Imports vellaLix.Data

Public Class ReportsAItemsSalesTests
    Inherits ReportsATest

    ''' <summary>
    ''' Each invoice is a type 2 ledger entry for a new client named Ann Lee. It has one item coded
    ''' "C" plus its id, with quantity 2, sell price 100, discount 10 and GST 9.
    ''' </summary>
    Private Shared Sub Invoice(uow As UnitOfWork, id As Integer, at As Date, Optional status As Integer = 1, Optional practitioner As Integer = 5)
        Dim gl As New GeneralLedger(uow) With {.GLTransactionTypeID = 2, .GLID = id, .GLTransactionDateTime = at, .InvoiceStatus = status,
            .GLPractitionerID = practitioner, .Client = NewClient(uow, "Ann", "Lee")}
        Dim item As New InvoicesItems(uow) With {.GeneralLedger = gl, .InvoiceItemCode = "C" & id, .ItemQuantity = 2D,
            .InvoiceItemSellPrice = 100D, .ItemDiscount = 10D, .ItemGSTAmount = 9D}
    End Sub

    Private Shared Function Codes(table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("InvoiceItemCode"))).ToArray()
    End Function

    <Fact>
    Public Sub ListsItemsOfInvoicesInTheRangeWithTotals()
        LogIn(5, eFunctionTerms.DLItemsSalesReport)
        Dim uow = NewUow()
        ' Invoice 1 at 4 PM on the end date is inside the range, invoice 2 has status 5, and
        ' invoice 3 falls a day past the end.
        Invoice(uow, 1, #3/10/2024 4:00:00 PM#)
        Invoice(uow, 2, #3/5/2024#, status:=5)
        Invoice(uow, 3, #3/11/2024#)
        ' Of these four locations, the inactive one and the system one must not be offered to the
        ' view.
        Dim l1 As New Locations(uow) With {.Location = "B Clinic"}, l2 As New Locations(uow) With {.Location = "A Clinic"}
        Dim l3 As New Locations(uow) With {.Location = "Closed", .LocationInactive = True}, l4 As New Locations(uow) With {.Location = "Sys", .System = True}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IItemSalesReport)()
        view.StartDate.Returns(#3/1/2024#)
        view.EndDate.Returns(#3/10/2024#)
        Dim sales As DataTable = Nothing
        view.ItemsSalesList = Arg.Do(Of DataTable)(Sub(t) sales = t)
        Dim locations As XPCollection(Of Locations) = Nothing
        view.LocationList = Arg.Do(Of XPCollection(Of Locations))(Sub(l) locations = l)

        Dim presenter As New ItemsSalesPresenter(view)
        presenter.GetItemSalesList(False)

        ' The remaining locations are sorted by name, so "A Clinic" precedes "B Clinic".
        Assert.Equal({"A Clinic", "B Clinic"}, locations.Cast(Of Locations).Select(Function(l) l.Location))
        Assert.Equal({"C1"}, Codes(sales))
        Dim row = sales.Rows(0)
        ' The expected figures follow from the item's values. The nett price is 100 − 10 + 9 = 99
        ' per unit, and times quantity 2 gives 198. The sell price, discount and GST totals are
        ' 200, 20 and 18.
        Assert.Equal(New Object() {"Ann Lee", 99D, 198D, 200D, 20D, 18D},
                     {row("ClientFirstLastName"), row("ItemNettPrice"), row("ItemTotal"), row("InvoiceItemSellPriceTotal"), row("ItemDiscountTotal"), row("ItemGSTAmountTotal")})
        ' Passing True also lists the status 5 invoice, and its item C2, dated 3/5, comes before
        ' C1, dated 3/10.
        presenter.GetItemSalesList(True)
        Assert.Equal({"C2", "C1"}, Codes(sales))
        view.DidNotReceive().ShowFlyout()
    End Sub

    <Fact>
    Public Sub UserWithoutPermissionSeesOnlyOwnInvoices()
        LogIn(5)
        Dim uow = NewUow()
        Invoice(uow, 1, #3/2/2024#)
        Invoice(uow, 2, #3/3/2024#, practitioner:=6)
        uow.CommitChanges()
        Dim view = Substitute.For(Of IItemSalesReport)()
        view.UserID.Returns(5)

        ' This overload takes the dates as arguments and returns its table, so nothing needs
        ' capturing from the view.
        Dim sales = New ItemsSalesPresenter(view).GetItemSalesList(#3/1/2024#, #3/10/2024#, False)

        ' Without the permission only the invoice of practitioner 5 is listed, and the presenter
        ' shows the flyout.
        Assert.Equal({"C1"}, Codes(sales))
        view.Received().ShowFlyout()
    End Sub

End Class
