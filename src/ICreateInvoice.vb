' Chooses who an invoice is raised against: a client or a third party, identified by GUIDs, with
' third-party candidates supplied write-only as Data.Client records.
Imports DevExpress.Xpo
Public Interface ICreateInvoice
    WriteOnly Property ThirdPartyList() As XPCollection(Of Data.Client)
    Property ThirdPartyGUID() As Guid
    Property ClientOrThirdPartyInvoice() As ApplicationEnums.ClientType
    Property ClientGUID() As Guid
    WriteOnly Property ThirdPartyBillableGUID As Guid
End Interface
