' Holds editable custom-list fields and takes the custom lists themselves write-only.
Imports DevExpress.Xpo
Public Interface ICustomListField

    Property CustomListFieldList As XPCollection(Of Data.CustomListField)
    WriteOnly Property CustomListList As XPCollection(Of Data.CustomList)
End Interface
