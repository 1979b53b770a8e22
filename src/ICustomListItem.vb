' Holds editable custom-list items, takes custom lists write-only, and supplies a client layout
' file location string.
Imports DevExpress.Xpo

Public Interface ICustomListItem
    Property CustomListItemList As XPCollection(Of Data.CustomListItem)
    ReadOnly Property ClientLayoutFileLocation() As String
    WriteOnly Property CustomListList As XPCollection(Of Data.CustomList)
End Interface
