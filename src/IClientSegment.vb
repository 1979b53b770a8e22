' Holds an editable collection of client-segment records and takes clients and segments
' write-only, so callers can set them but never read them back.
Imports System.Collections.Generic
Imports DevExpress.Xpo
Public Interface IClientSegment

    Property ClientSegmentList As XPCollection(Of Data.ClientSegment)
    WriteOnly Property ClientList As ICollection(Of Data.UserVisibleClientList)
    WriteOnly Property SegmentList As XPCollection(Of Data.Segment)
End Interface
