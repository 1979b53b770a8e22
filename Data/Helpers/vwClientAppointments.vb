Namespace vellaLix.Data

    ''' <summary>Appointments with their practitioner and consultation item, as rows named TM1 for the caller's criteria.</summary>
    Public Class vwClientAppointments

        Private Const AppointmentsSql As String =
            "SELECT a.AppointmentGUID, a.ClientGUID, a.AppointmentDate, a.AppointmentStartTime, a.AppointmentEndTime, " &
            "a.PractitionerID, u.UserFirstName AS PractitionerFirstName, u.UserLastName AS PractitionerLastName, " &
            "i.ItemDescription, a.AppointmentCancelled, a.AppointmentNotes " &
            "FROM Appointments a LEFT OUTER JOIN Users u ON u.UserID = a.PractitionerID " &
            "LEFT OUTER JOIN Items i ON i.ItemGUID = a.AppointmentItemGUID"

        ''' <summary>
        ''' criteria: a SQL condition on the columns (with or without its WHERE keyword, columns plain or as
        ''' TM1.column); orderBy: an ORDER BY clause or empty.
        ''' </summary>
        Public Shared Function GetData(criteria As String, orderBy As String) As XPDataView
            Dim where As String = If(criteria, String.Empty).Trim()
            If where <> String.Empty AndAlso Not where.StartsWith("WHERE ", StringComparison.OrdinalIgnoreCase) Then where = "WHERE " & where
            Dim sql As String = "SELECT * FROM (" & AppointmentsSql & ") TM1 " & where & " " & If(orderBy, String.Empty)
            Return Query.DataView(sql,
                                  {Query.Column("AppointmentGUID", GetType(Guid)), Query.Column("ClientGUID", GetType(Guid)),
                                   Query.Column("AppointmentDate", GetType(Date)), Query.Column("AppointmentStartTime", GetType(Date)),
                                   Query.Column("AppointmentEndTime", GetType(Date)), Query.Column("PractitionerID", GetType(Integer)),
                                   Query.Column("PractitionerFirstName", GetType(String)), Query.Column("PractitionerLastName", GetType(String)),
                                   Query.Column("ItemDescription", GetType(String)), Query.Column("AppointmentCancelled", GetType(Boolean)),
                                   Query.Column("AppointmentNotes", GetType(String))})
        End Function

    End Class

End Namespace
