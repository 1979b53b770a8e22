' Refund processing contract: it takes payment types write-only and exchanges the client GUID,
' locations and practitioners as Data.Users.
Imports DevExpress.Xpo
Public Interface IRefundProcessing
    WriteOnly Property PaymentTypeList() As XPCollection(Of Data.PaymentTypes)
    Property ClientGUID() As Guid
    Property LocationList() As XPCollection(Of Data.Locations)
    Property PractitionerList() As XPCollection(Of Data.Users)
End Interface
