' Exposes a readable and writable collection of Data.Supplements records.
Imports DevExpress.Xpo

Public Interface ISupplements

    Property SupplementsList() As XPCollection(Of Data.Supplements)
End Interface
