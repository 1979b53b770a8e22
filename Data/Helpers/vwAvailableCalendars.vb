Namespace vellaLix.Data

    ''' <summary>The calendars a user may show: the user's CalendarVisibility rows of enabled practitioners.</summary>
    Public Class vwAvailableCalendars

        ''' <summary>PractitionerID, PractitionerName, ShowCalendar, CalendarReadOnly, CalendarOrder; in calendar order.</summary>
        Public Shared Function GetList(userID As Integer) As XPView
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(CalendarVisibility))
            view.AddProperty("PractitionerID", "Practitioner.UserID")
            view.AddProperty("PractitionerName", "Practitioner.UserFirstLastName")
            view.AddProperty("ShowCalendar", "ShowCalendar")
            view.AddProperty("CalendarReadOnly", "CalendarReadOnly")
            view.AddProperty("CalendarOrder", "CalendarOrder")
            view.Criteria = CriteriaOperator.Parse("User.UserID = ? And Practitioner.UserEnabled = ?", userID, True)
            view.Sorting.Add(New SortProperty("CalendarOrder", DevExpress.Xpo.DB.SortingDirection.Ascending))
            Return view
        End Function

    End Class

End Namespace
