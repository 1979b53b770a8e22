' Contract for an invoice screen: it exchanges the invoice GeneralLedger record and its current
' line item, the items, payments and appointments, the location, the practitioner, the transaction
' type and the client payment type, and it supplies the current user, GST rate and settings.
Imports DevExpress.Xpo
Public Interface IInvoice

    Property ItemList() As XPCollection(Of Data.Items)
    Property Payments() As XPCollection(Of Data.GeneralLedgerPayment)
    Property AppointmentList() As XPCollection(Of Data.Appointments)
    Property LocationID() As Integer
    ''' <summary>
    ''' Keeps two client GUIDs, the one charged and the one referenced, so they can hold different
    ''' clients.
    ''' </summary>
    Property ClientGUIDToBeCharged() As Guid
    Property ReferencedClientGUID() As Guid
    ReadOnly Property CurrentUser() As Data.Users
    Property InvoiceItem() As Data.InvoicesItems
    Property Invoice() As Data.GeneralLedger
    ReadOnly Property GSTRate() As Double
    Property LocationList() As XPCollection(Of Data.Locations)
    WriteOnly Property PaymentTypeList() As XPCollection(Of Data.PaymentTypes)
    Property ClientPaymentTypeGUID() As Guid
    Property PractitionerID As Integer
    Property TransactionTypeID As Integer
    ''' <summary>
    ''' Uses ApplicationEnums.ClientType, the same enum ICreateInvoice uses to choose between a
    ''' client and a third-party invoice.
    ''' </summary>
    Property ClientEntryTypeID As ApplicationEnums.ClientType
    Property InvoiceStatuses() As XPCollection(Of Data.InvoiceStatus)
    ReadOnly Property MPS() As MPSettings
End Interface
