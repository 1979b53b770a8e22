' Exposes a readable and writable collection of Data.CustomList records.
Imports DevExpress.Xpo

Public Interface ICustomList

    Property CustomListList As XPCollection(Of Data.CustomList)
End Interface
