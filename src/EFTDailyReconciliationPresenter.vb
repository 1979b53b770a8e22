''' <summary>
''' Fetches EFTPOS reconciliation rows for one day and merchant. GetEFTReport formats ForDate and
''' the following day as yyyy-MM-dd strings and passes both, with MerchantID, to
''' vwEFTPOSReconciliation.GetData.
''' </summary>
Public Class EFTDailyReconciliationPresenter

    Private _view As IEFTDailyReconciliation
    Public Sub New(view As IEFTDailyReconciliation)
        _view = view
        Init()

    End Sub

    Private Sub Init()

    End Sub

    Public Function GetEFTReport(ByVal ForDate As Date, ByVal MerchantID As String) As DevExpress.Xpo.XPDataView

        Dim fromDate As String = Format(ForDate, "yyyy-MM-dd")
        Dim toDate As String = Format(ForDate.AddDays(1), "yyyy-MM-dd")

        Return Data.vwEFTPOSReconciliation.GetData(fromDate, toDate, MerchantID)
    End Function

End Class
