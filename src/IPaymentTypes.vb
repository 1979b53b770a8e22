' Exposes a readable and writable collection of Data.PaymentTypes records.
Imports DevExpress.Xpo

Public Interface IPaymentTypes

    Property PaymentTypesList() As XPCollection(Of Data.PaymentTypes)
End Interface
