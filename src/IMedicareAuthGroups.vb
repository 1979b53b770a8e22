' Holds editable Medicare auth groups and takes claiming auth-group report data write-only.
Imports DevExpress.Xpo

Public Interface IMedicareAuthGroups
    WriteOnly Property ClaimingAuthGroupList() As MPClaiming.Reports.AuthGroupReportData
    Property MPAuthGroupList() As XPCollection(Of Data.MedicareAuthGroup)

End Interface
