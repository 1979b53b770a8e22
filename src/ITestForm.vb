' Declares one read-write property holding an XPO collection of GEvent objects.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface ITestForm
    Property GEventsList() As XPCollection(Of GEvent)
End Interface
