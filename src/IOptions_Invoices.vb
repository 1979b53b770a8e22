' Invoice options: four Boolean settings for multiple clients per invoice, per-location numbering,
' price editing and print confirmation, plus locations written in.
Imports DevExpress.Xpo

Public Interface IOptions_Invoices

    Property AllowMultipleClientsPerInvoice() As Boolean
    Property InvoiceNumberingPerLocation() As Boolean
    Property AllowInvoicePriceEditing() As Boolean
    Property ConfirmInvoicePrintedOK() As Boolean
    WriteOnly Property Locations() As XPCollection(Of Data.Locations)

End Interface
