' Exposes a readable and writable collection of Data.ReportDefinition records.
Imports DevExpress.Xpo

Public Interface IReportDefinition

    Property ReportList() As XPCollection(Of Data.ReportDefinition)

End Interface
