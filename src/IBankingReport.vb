' Banking report view. It holds a read/write payments DataTable and receives write-only lookups
' for payment types, locations, clients and invoices.
Imports DevExpress.Xpo
Imports vellaLix.Data


Public Interface IBankingReport
    Inherits IReport

    Property PaymentsList() As DataTable
    WriteOnly Property PaymentTypesList() As XPCollection(Of PaymentTypes)
    WriteOnly Property LocationsList() As XPCollection(Of Locations)
    WriteOnly Property ClientList() As ICollection(Of UserVisibleClientList)
    WriteOnly Property InvoiceList() As XPView
End Interface
