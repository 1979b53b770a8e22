' Practitioner schedule contract: it exchanges practitioners and schedule entries, supplies the
' user ID, and offers UpdateSchedule.
Imports DevExpress.Xpo

Public Interface IPractitionerSchedule

    Property Practitioners() As XPView
    ReadOnly Property UserID() As Integer
    Property ScheduleList() As XPCollection(Of Data.PractitionerSchedule)
    Sub UpdateSchedule()

End Interface
