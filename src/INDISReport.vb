' NDIS report contract: it receives the data table and third parties write-only and exchanges the
' date range and chosen third-party GUID.
Imports DevExpress.Xpo
Public Interface INDISReport

    WriteOnly Property NDISData() As DataTable
    Property StartDate() As Date
    Property EndDate() As Date
    Property ThirdPartyGUID() As Guid
    WriteOnly Property ThirdPartyList() As XPCollection(Of Data.Client)

End Interface
