''' <summary>
''' Only receives a DataTable of draft invoices; callers cannot read it back through this contract.
''' </summary>
Public Interface IDraftInvoices

    WriteOnly Property DraftInvoiceList As DataTable

End Interface
