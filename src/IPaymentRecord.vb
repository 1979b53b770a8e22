' Payment recording contract: it exchanges the GeneralLedger payment, the payment list and payment
' ID, and the client's outstanding and to-be-paid invoice DataSets, supplies user and location
' IDs, and offers SyncPayments.
Imports DevExpress.Xpo
Public Interface IPaymentRecord

    WriteOnly Property PaymentTypesList() As XPCollection(Of Data.PaymentTypes)
    ReadOnly Property CurrentUser() As Integer
    Property PaymentList() As XPCollection(Of Data.GeneralLedger)
    Property Payment() As Data.GeneralLedger
    Property ClientGUID() As Guid
    Property ClientOutstandingInvoices() As DataSet
    Property InvoicesToBePaid() As DataSet
    ReadOnly Property LocationID As Integer
    Sub SyncPayments()
    Property PaymentID As Integer
End Interface
