Imports System.Collections.Generic
Imports DevExpress.Xpo

''' <summary>
''' Shared report contract extending IReport that takes client and location lists write-only for
''' invoice reports.
''' </summary>
Public Interface IInvoiceReportsBase
    Inherits IReport

    WriteOnly Property ClientList() As ICollection(Of Data.UserVisibleClientList)
    WriteOnly Property LocationList() As XPCollection(Of Data.Locations)

End Interface
