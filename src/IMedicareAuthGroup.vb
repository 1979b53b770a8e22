' Exposes a readable and writable collection of Data.MedicareAuthGroup records.
Imports DevExpress.Xpo

Public Interface IMedicareAuthGroup

    Property MedicareAuthGroupList() As XPCollection(Of Data.MedicareAuthGroup)
End Interface
