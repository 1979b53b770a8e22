''' <summary>
''' Declares a view that exposes only the current user's integer ID.
''' </summary>
Public Interface ICalendarVisibility

    ReadOnly Property UserID() As Integer

End Interface
