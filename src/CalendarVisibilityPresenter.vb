' Loads one user's calendar visibility rows into a private unit of work on the default data layer,
' commits any edits made to them, and then tells listeners. GetCalendars must run before
' UpdateVisibleCalendars, or the event carries Nothing.
Imports DevExpress.Xpo
Imports vellaLix.Data
Public Class CalendarVisibilityPresenter
    Public Event CalendarVisibilityChanged(ByVal _dsCalendars As XPCollection(Of CalendarVisibility))
    Private _view As ICalendarVisibility
    Private _uow As New UnitOfWork(XpoDefault.DataLayer)
    Private _userID As Integer
    Private dsCalendars As XPCollection(Of CalendarVisibility)

    Public Sub New(ByVal view As ICalendarVisibility, ByVal userID As Integer)
        _view = view
        _userID = userID
    End Sub

    Private Sub New()
    End Sub

    Public Function GetCalendars() As XPCollection(Of CalendarVisibility)
        ' Each call builds a new user-filtered collection, and that collection is the one the
        ' event passes on.
        dsCalendars = New XPCollection(Of CalendarVisibility)(_uow, CalendarVisibility.Fields.User.UserID = _userID)
        Return dsCalendars
    End Function
    Public Sub UpdateVisibleCalendars()
        _uow.CommitChanges()
        RaiseEvent CalendarVisibilityChanged(dsCalendars)
    End Sub
End Class
