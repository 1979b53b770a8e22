''' <summary>
''' Receives ledger and transaction-type tables write-only and offers a call that opens a ledger
''' record.
''' </summary>
Public Interface IInvoiceSearch
    WriteOnly Property GeneralLedgerList() As DataTable
    WriteOnly Property TransactionTypeList() As DataTable
    Sub GoToGLRecord()

End Interface
