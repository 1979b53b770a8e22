''' <summary>
''' Presenter that fetches payments reconciliation data for an IHealthPointPaymentsReconciliation
''' view: GetHFPaymentsReport formats both dates as yyyy-MM-dd, with the end date moved one day
''' later, and passes them with the merchant ID to
''' vwHealthPointPaymentsReconciliation.GetPaymentsData.
''' </summary>
Public Class HealthPointPaymentsReconciliationPresenter

    Private _view As IHealthPointPaymentsReconciliation

    Public Sub New(ByVal view As IHealthPointPaymentsReconciliation)
        _view = view
        Init()
    End Sub

    Private Sub Init()
    End Sub

    Public Function GetHFPaymentsReport(FromDate As Date, ToDate As Date, MerchantID As String) As DevExpress.Xpo.XPDataView
        Dim FromDateSTR As String = Format(FromDate, "yyyy-MM-dd")
        Dim ToDateSTR As String = Format(DateAdd(DateInterval.Day, 1, ToDate), "yyyy-MM-dd")
        Return Data.vwHealthPointPaymentsReconciliation.GetPaymentsData(FromDateSTR, ToDateSTR, MerchantID)

    End Function

End Class
