Imports vellaLix.Data

Public Class BillingListsTests
    Inherits DatabaseTest

    ' Payment types Cash (refundable), Card and Old (disabled), beside the seeded HealthPoint; locations Main, Closed (inactive) and Sys (system).
    Public Sub New()
        Dim uow = NewUow()
        Dim a As New PaymentTypes(uow) With {.PaymentType = "Cash", .Enabled = True, .Refundable = True}
        Dim b As New PaymentTypes(uow) With {.PaymentType = "Card", .Enabled = True}
        ' Old is refundable but not enabled, which tells filters on Enabled apart from filters on
        ' Refundable.
        Dim c As New PaymentTypes(uow) With {.PaymentType = "Old", .Refundable = True}
        Dim x As New Locations(uow) With {.Location = "Main"}
        Dim y As New Locations(uow) With {.Location = "Closed", .LocationInactive = True}
        ' One location of each kind lets each list show whether it keeps inactive and system
        ' locations.
        Dim z As New Locations(uow) With {.Location = "Sys", .System = True}
        uow.CommitChanges()
    End Sub

    ''' <summary>
    ''' Names are joined in the collection's own order, so assertions that use this also check how
    ''' the presenter sorts.
    ''' </summary>
    Private Shared Function Names(Of T)(list As XPCollection(Of T), name As Func(Of T, String)) As String
        Return String.Join(", ", list.Cast(Of T).Select(name))
    End Function

    Private Shared ReadOnly TypeName As Func(Of PaymentTypes, String) = Function(p) p.PaymentType
    Private Shared ReadOnly LocationName As Func(Of Locations, String) = Function(l) l.Location

    <Fact>
    Public Sub PaymentProcessingListsTheEnabledPaymentTypes()
        Dim view = Substitute.For(Of IPaymentProcessing)()
        Dim types As XPCollection(Of PaymentTypes) = Nothing
        ' Arg.Do captures the collection the presenter assigns to the view's PaymentTypeList
        ' property.
        view.PaymentTypeList = Arg.Do(Of XPCollection(Of PaymentTypes))(Sub(l) types = l)
        Dim presenter As New PaymentProcessingPresenter(view)
        ' Only enabled types, in name order: Old is dropped and the seeded HealthPoint is kept.
        Assert.Equal("Card, Cash, HealthPoint", Names(types, TypeName))
    End Sub

    <Fact>
    Public Sub RefundProcessingListsRefundablePaymentTypesAndActiveLocations()
        Dim view = Substitute.For(Of IRefundProcessing)()
        Dim types As XPCollection(Of PaymentTypes) = Nothing
        view.PaymentTypeList = Arg.Do(Of XPCollection(Of PaymentTypes))(Sub(l) types = l)
        Dim presenter As New RefundProcessingPresenter(view)
        ' Only types that are both enabled and refundable remain, just Cash; locations drop the
        ' inactive one but keep the system one.
        Assert.Equal("Cash", Names(types, TypeName))
        Assert.Equal("Main, Sys", Names(view.LocationList, LocationName))
    End Sub

    <Fact>
    Public Sub InvoicePaymentMethodListsEveryPaymentType()
        Dim view = Substitute.For(Of IInvoicePaymentMethod)()
        Dim types As XPCollection(Of PaymentTypes) = Nothing
        view.PaymentTypeList = Arg.Do(Of XPCollection(Of PaymentTypes))(Sub(l) types = l)
        Dim presenter As New InvoicePaymentMethodPresenter(view)
        ' Every type, disabled Old included; the names are sorted here, so the presenter's order
        ' is not checked.
        Assert.Equal("Card, Cash, HealthPoint, Old", String.Join(", ", types.Cast(Of PaymentTypes).Select(TypeName).OrderBy(Function(s) s)))
    End Sub

    <Fact>
    Public Sub InvoiceReportsListsTheActiveLocations()
        Dim view = Substitute.For(Of IInvoiceReportsBase)()
        Dim locations As XPCollection(Of Locations) = Nothing
        view.LocationList = Arg.Do(Of XPCollection(Of Locations))(Sub(l) locations = l)
        Dim presenter As New InvoiceReportsPresenter(view)
        ' Reports drop both the inactive location and the system location.
        Assert.Equal("Main", Names(locations, LocationName))
    End Sub

    <Fact>
    Public Sub CreateInvoiceOffersTheThirdPartiesAndTheClientsOwn()
        Dim uow = NewUow()
        Dim fund As New Client(uow) With {.FirstName = "Fund", .ClientEntryTypeID = 3}
        Dim ann As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        uow.CommitChanges()
        ' Ann is billed to Fund through ThirdPartyBillableGUID, committed separately.
        ann.ThirdPartyBillableGUID = fund.ClientGUID
        uow.CommitChanges()
        Dim view = Substitute.For(Of ICreateInvoice)()
        view.ClientGUID.Returns(ann.ClientGUID)
        Dim parties As XPCollection(Of Client) = Nothing
        view.ThirdPartyList = Arg.Do(Of XPCollection(Of Client))(Sub(l) parties = l)
        Dim presenter As New CreateInvoicePresenter(view)
        ' Only the entry type 3 client is offered, and the view is given Ann's own third party as
        ' the selection.
        Assert.Equal("Fund", Names(parties, Function(c As Client) c.FirstName))
        view.Received().ThirdPartyBillableGUID = fund.ClientGUID
    End Sub

End Class
