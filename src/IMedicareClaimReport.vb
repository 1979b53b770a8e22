' Report contract extending IReport that receives an XPView of data and supplies a filter value
' and from and to dates.
Imports DevExpress.Xpo
Public Interface IMedicareClaimReport
    Inherits IReport

    ReadOnly Property FilterValue() As Integer
    WriteOnly Property ReportData() As XPView
    ReadOnly Property FromDate() As Date
    ReadOnly Property ToDate() As Date

End Interface
