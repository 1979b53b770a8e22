' Payment screen contract extending IPaymentView_Base, which adds the current user and payment
' record: it exchanges amounts, client, location, account credit, invoice DataSets and refunds.
Imports DevExpress.Xpo
Public Interface IPaymentView
    Inherits IPaymentView_Base

    Sub SetUserList()

    Property PaymentAmount() As Decimal
    Property AssignedToInvoices() As Decimal
    WriteOnly Property PaymentTypesList() As XPCollection(Of Data.PaymentTypes)
    Property ClientGUID() As Guid
    Property ClientOutstandingInvoices() As DataSet
    Property LocationID() As Integer
    Property LocationList() As DevExpress.Xpo.XPCollection(Of Data.Locations)
    ''' <summary>
    ''' Refunds appear twice, as a Decimal total and as an XPDataView list, so each can be set on
    ''' its own.
    ''' </summary>
    Property RefundAmount() As Decimal
    Property RefundList() As DevExpress.Xpo.XPDataView
    Property AccountCredit() As Decimal
    Property PaymentID() As Integer
    Property InvoicesToBePaid() As DataSet

End Interface
