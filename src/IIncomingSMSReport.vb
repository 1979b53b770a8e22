' Incoming-SMS report contract: SMS rows arrive as an XPDataView and clients as a collection, both
' write-only, while the start and end dates are exchanged both ways.
Imports System.Collections.Generic
Imports DevExpress.Xpo
Public Interface IIncomingSMSReport

    WriteOnly Property SMSList() As XPDataView
    WriteOnly Property ClientList() As ICollection(Of Data.UserVisibleClientList)

    Property EndDate() As Date
    Property StartDate() As Date

End Interface
