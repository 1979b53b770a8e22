' Invoice list contract for one client: it exchanges client and referenced-client GUIDs,
' transactions, third-party invoice and client XPViews, and the price-edit flag, and it takes
' transaction types and invoice statuses write-only.
Imports System.Collections.Generic
Imports DevExpress.Xpo
Public Interface IInvoiceMaster

    Property ClientGUID() As Guid
    Property ReferencedClientGUID() As Guid
    Property TransactionList() As ICollection(Of Data.Transactions)
    Property ClientThirdPartyInvoices() As XPView
    Property ThirdPartyClients() As XPView
    WriteOnly Property TransactionTypeList() As DataTable
    Property AllowInvoiceItemPriceEdit As Boolean
    Property ClientEntryTypeID As ApplicationEnums.ClientType
    WriteOnly Property InvoiceStatusList() As XPCollection(Of Data.InvoiceStatus)
    ''' <summary>
    ''' Read-only, so the implementer alone decides whether deleted and voided transactions are
    ''' shown.
    ''' </summary>
    ReadOnly Property ShowDeletedVoidedTransactions() As Boolean
End Interface
