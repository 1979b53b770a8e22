' Gives the view every PaymentTypes record, unfiltered and unsorted, loaded in a new unit of work
' on the default data layer at construction.
Imports DevExpress.Xpo
Public Class InvoicePaymentMethodPresenter

    Private _paymentTypesList As XPCollection(Of Data.PaymentTypes)
    Private _view As IInvoicePaymentMethod

    Public Sub New(ByVal view As IInvoicePaymentMethod)
        _view = view

        Init()
    End Sub


    Private Sub Init()
        _paymentTypesList = New XPCollection(Of Data.PaymentTypes)(New Data.UOWBPA(XpoDefault.DataLayer))
        _view.PaymentTypeList = _paymentTypesList
    End Sub


End Class
