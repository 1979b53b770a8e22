' Contract for a credit screen: it exchanges the credit amount and the amount assigned to
' invoices, the GeneralLedger credit record and its ID, account credit, location data, and the
' DataSets of the client's outstanding and credited invoices.
Imports DevExpress.Xpo
Public Interface ICreditView

    Property CreditAmount() As Decimal
    Property AssignedToInvoices() As Decimal
    ReadOnly Property CurrentUser() As Integer
    Property Credit() As Data.GeneralLedger
    Property ClientGUID() As Guid
    Property ClientOutstandingInvoices() As DataSet
    Property InvoicesCredited() As DataSet
    Property LocationID() As Integer
    Property AccountCredit() As Decimal
    Property LocationList() As XPCollection(Of Data.Locations)
    Property CreditID() As Integer
End Interface
