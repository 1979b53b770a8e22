''' <summary>
''' Presenter that fetches claims reconciliation data for an IHealthPointClaimsReconciliation view:
''' GetHFClaimsReport turns the dates into yyyy-MM-dd strings, moving the end date on by one day,
''' and passes them with the merchant ID and unpaid flag to
''' vwHealthPointClaimsReconciliation.GetClaimsData.
''' </summary>
Public Class HealthPointClaimsReconciliationPresenter

    Private _view As IHealthPointClaimsReconciliation

    Public Sub New(ByVal view As IHealthPointClaimsReconciliation)
        _view = view
        Init()
    End Sub

    Private Sub Init()
    End Sub

    Public Function GetHFClaimsReport(FromDate As Date, ToDate As Date, MerchantID As String, Unpaid As Boolean) As DevExpress.Xpo.XPDataView
        Dim FromDateSTR As String = Format(FromDate, "yyyy-MM-dd")
        Dim ToDateSTR As String = Format(DateAdd(DateInterval.Day, 1, ToDate), "yyyy-MM-dd")
        Return Data.vwHealthPointClaimsReconciliation.GetClaimsData(FromDateSTR, ToDateSTR, MerchantID, Unpaid)

    End Function

End Class
