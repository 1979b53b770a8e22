' Exchanges users and calendar visibility records and supplies the current user ID.
Imports DevExpress.Xpo

Public Interface IOptions_CalendarManagement

    Property UserList() As XPCollection(Of Data.Users)
    Property CalendarList() As XPCollection(Of Data.CalendarVisibility)
    ReadOnly Property UserID() As Integer
End Interface
