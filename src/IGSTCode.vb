' Exposes a readable and writable collection of Data.GSTCode records.
Imports DevExpress.Xpo

Public Interface IGSTCode

    Property GSTCodeList As XPCollection(Of Data.GSTCode)
End Interface
