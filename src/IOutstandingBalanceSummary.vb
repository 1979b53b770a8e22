' Outstanding balance summary report extending IReport that takes clients and
' Data.vwOutstandingBalance rows write-only, both as collections.
Imports System.Collections.Generic
Imports DevExpress.Xpo
Public Interface IOutstandingBalanceSummary
    Inherits IReport

    WriteOnly Property ClientList() As ICollection(Of Data.UserVisibleClientList)
    WriteOnly Property OutstandingBalance() As ICollection(Of Data.vwOutstandingBalance)

End Interface
