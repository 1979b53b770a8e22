' Outstanding balance report extending IReport that takes clients and an outstanding-invoice table
' write-only.
Imports System.Collections.Generic
Imports DevExpress.Xpo
Public Interface IOutstandingBalance
    Inherits IReport

    WriteOnly Property ClientList() As ICollection(Of Data.UserVisibleClientList)
    WriteOnly Property OutstandingInvoiceList() As DataTable

End Interface
