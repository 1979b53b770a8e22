' Fills the view's payment type list as soon as the presenter is built, reading only enabled
' payment types from the default XPO data layer, sorted ascending by name.
Imports DevExpress.XtraEditors
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports DevExpress.Data.Filtering
Imports vellaLix.Data
Imports System.Windows.Forms
Imports DevExpress.XtraGrid
Imports vellaLix.MP
Imports DevExpress.XtraScheduler

#Region "PaymentProcessing"
Public Class PaymentProcessingPresenter

    Private _uow As UOWBPA
    Private _view As IPaymentProcessing

    Public Sub New(ByVal view As IPaymentProcessing)
        _view = view
        ' Init writes to the view, so _view must be assigned before this call.
        Init()
    End Sub

    Private Sub Init()

        _uow = New UOWBPA(XpoDefault.DataLayer)

        ' The collection is bound to _uow, so it must be created after the unit of work.
        _view.PaymentTypeList = New XPCollection(Of PaymentTypes)(_uow, PaymentTypes.Fields.Enabled = New OperandValue(True), New SortProperty("PaymentType", SortingDirection.Ascending))

    End Sub

End Class
#End Region
