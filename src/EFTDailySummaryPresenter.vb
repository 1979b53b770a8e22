''' <summary>
''' Fetches the daily transaction summary for one day by passing startDate and the next day, both as
''' yyyy-MM-dd strings, to vwDailyTransactionSummary.GetData.
''' </summary>
Public Class EFTDailySummaryPresenter

    Public Sub New(ByVal view As IEFTDailySummary)

    End Sub

    Public Function GetSummaryReport(ByVal startDate As Date) As DevExpress.Xpo.XPDataView
        Dim fromDate As String = Format(startDate, "yyyy-MM-dd")
        Dim toDate As String = Format(startDate.AddDays(1), "yyyy-MM-dd")
        Return Data.vwDailyTransactionSummary.GetData(fromDate, toDate)

    End Function


End Class
