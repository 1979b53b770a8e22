' Payment method picker: it exchanges the chosen type GUID, amount and client GUID, and reports
' whether the type should be set as preferred.
Imports DevExpress.Xpo
Public Interface IInvoicePaymentMethod
    Property PaymentMethodTypeGUID() As Guid
    ReadOnly Property SetAsPreferredType() As Boolean
    Property PaymentAmount() As Decimal
    WriteOnly Property PaymentTypeList() As XPCollection(Of Data.PaymentTypes)
    Property ClientGUID() As Guid
End Interface
