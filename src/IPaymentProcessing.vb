' Takes payment types write-only, exchanges the client GUID, and reports whether to set a
' preferred type.
Imports DevExpress.Xpo
Public Interface IPaymentProcessing

    ReadOnly Property SetAsPreferredType() As Boolean
    WriteOnly Property PaymentTypeList() As XPCollection(Of Data.PaymentTypes)
    Property ClientGUID() As Guid
End Interface
