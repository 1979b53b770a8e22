' Exposes a readable and writable collection of Data.StateRegion records.
Imports DevExpress.Xpo
Public Interface IStateRegion

    Property StateRegionList() As XPCollection(Of Data.StateRegion)
End Interface
