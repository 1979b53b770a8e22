' Refund view contract: it holds the GeneralLedger refund, client GUID and a Data.UOWBPA unit of
' work, loads a refund by GUID, and takes payment types and an enable-controls flag write-only.
Imports DevExpress.Xpo
Public Interface IRefundView
    WriteOnly Property PaymentTypesList() As XPCollection(Of Data.PaymentTypes)
    Property LocationList() As XPCollection(Of Data.Locations)
    Sub SetUserList()
    Sub LoadRefund(ByVal RefundGUID As Guid)
    Property Refund() As Data.GeneralLedger
    Property ClientGUID() As Guid
    Property uow() As Data.UOWBPA
    WriteOnly Property EnableControls As Boolean
End Interface
