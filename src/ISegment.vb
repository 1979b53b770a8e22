' Exposes a readable and writable collection of Data.Segment records.
Imports DevExpress.Xpo

Public Interface ISegment

    Property SegmentList() As XPCollection(Of Data.Segment)
End Interface
