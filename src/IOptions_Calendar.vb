' Calendar visibility options: it exchanges the calendar list, the viewer list and single records
' for the viewer and the current calendar, and supplies the user ID.
Imports DevExpress.Xpo

Public Interface IOptions_Calendar

    Property CalendarList() As XPCollection(Of Data.CalendarVisibility)
    Property MyCalendarViewer() As Data.CalendarVisibility
    Property MyCalendarViewerList() As XPCollection(Of Data.CalendarVisibility)
    Property Calendar() As Data.CalendarVisibility
    ReadOnly Property UserID() As Integer

End Interface
