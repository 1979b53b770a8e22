' Schedule editing contract for a DevExpress scheduler: it holds the appointment and scheduler
' control, loads practitioners, and supplies the default status, user ID and work hours.
Imports DevExpress.XtraScheduler
Public Interface IPractitionerScheduleEditView

    ReadOnly Property StatusIDDefault As Integer
    ReadOnly Property UserID As Integer
    Property apt As Appointment
    Property schedular() As MPSchedulerControl
    Sub GetPractitioners()
    ReadOnly Property WorkHoursStartTime As TimeSpan
    ReadOnly Property WorkHoursEndTime As TimeSpan

End Interface
