' Fills the view's pick lists once at construction, using a fresh UOWBPA on the default data
' layer. The payment types are those both enabled and refundable, and the locations are those not
' marked inactive, each sorted ascending by name. Unlike RefundPresenter, this does not exclude
' System locations.
Imports MPLicense

Public Class RefundProcessingPresenter

    Private _view As IRefundProcessing

    Sub New(view As IRefundProcessing)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        Dim uow As New Data.UOWBPA(DevExpress.Xpo.XpoDefault.DataLayer)

        _view.PaymentTypeList = New DevExpress.Xpo.XPCollection(Of Data.PaymentTypes)(uow, (Data.PaymentTypes.Fields.Enabled = New DevExpress.Data.Filtering.OperandValue(True)) And (Data.PaymentTypes.Fields.Refundable = New DevExpress.Data.Filtering.OperandValue(True)), New DevExpress.Xpo.SortProperty("PaymentType", DevExpress.Xpo.DB.SortingDirection.Ascending))
        _view.LocationList = New DevExpress.Xpo.XPCollection(Of Data.Locations)(uow, Data.Locations.Fields.LocationInactive = New DevExpress.Data.Filtering.OperandValue(False), New DevExpress.Xpo.SortProperty("Location", DevExpress.Xpo.DB.SortingDirection.Ascending))
    End Sub
End Class
