Namespace vellaLix.Data

    ''' <summary>GeneralLedger.InvoiceStatus values of invoices and quotes; 5 and 6 are left out of balances.</summary>
    Public Enum InvoiceStatusType
        InvoicePaymentDue = 1
        QuoteIssued = 4
        VoidedInvoice = 5
        VoidedByUser = 6
    End Enum

End Namespace
