''' <summary>
''' Checks whether an appointment lies within working hours, with overloads for Date, TimeSpan and
''' full Date bounds. Each starts from True and clears it if the start or the end falls outside the
''' bounds. Both bounds are inclusive, so with hours 09:00 to 17:00, an appointment from 16:30 to
''' 17:00 passes and one ending at 17:15 fails.
''' </summary>
Public Class AppointmentTimeValidator
    Public Shared Function IsAppointmentTimeValid(ByVal StartTime As Date, ByVal EndTime As Date, ByVal WorkHoursStartTime As TimeSpan, ByVal WorkHoursEndTime As TimeSpan) As Boolean
        Dim blnReturn As Boolean = True

        ' Only the time of day is compared, so the dates of StartTime and EndTime play no part.
        If StartTime.TimeOfDay < WorkHoursStartTime Or StartTime.TimeOfDay > WorkHoursEndTime Then
            blnReturn = False
        End If

        If EndTime.TimeOfDay > WorkHoursEndTime Or EndTime.TimeOfDay < WorkHoursStartTime Then
            blnReturn = False
        End If

        Return blnReturn
    End Function

    Public Shared Function IsAppointmentTimeValid(ByVal StartTime As TimeSpan, ByVal EndTime As TimeSpan, ByVal WorkHoursStartTime As TimeSpan, ByVal WorkHoursEndTime As TimeSpan) As Boolean
        Dim blnReturn As Boolean = True

        If StartTime < WorkHoursStartTime Or StartTime > WorkHoursEndTime Then
            blnReturn = False
        End If

        If EndTime > WorkHoursEndTime Or EndTime < WorkHoursStartTime Then
            blnReturn = False
        End If

        Return blnReturn
    End Function

    Public Shared Function IsAppointmentTimeValid(ByVal StartTime As Date, ByVal EndTime As Date, ByVal WorkHoursStartTime As Date, ByVal WorkHoursEndTime As Date) As Boolean
        Dim blnReturn As Boolean = True

        ' Whole Date values are compared here, so the work-hours bounds must carry the
        ' appointment's own date.
        If StartTime < WorkHoursStartTime Or StartTime > WorkHoursEndTime Then
            blnReturn = False
        End If

        If EndTime > WorkHoursEndTime Or EndTime < WorkHoursStartTime Then
            blnReturn = False
        End If

        Return blnReturn
    End Function

End Class
