' Declares one read-write property holding an XPO collection of Titles.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface ITitles
    Property TitlesList() As XPCollection(Of Titles)
End Interface
