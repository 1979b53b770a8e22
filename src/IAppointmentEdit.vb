' Defines the appointment edit form. It exposes the appointment and its reminder, the reminder
' channel flags, the work-hours window, the conflict setting, and loaders for clients, users,
' practitioners and consultation items.
Imports vellaLix
Imports DevExpress.Xpo
Imports DevExpress.XtraScheduler
Imports vellaLix.Data

Public Interface IAppointmentEdit

    ReadOnly Property UserID() As Integer

    ''' <summary>
    ''' Returns a Boolean that lets the implementer decide whether an out-of-hours or invalid time
    ''' may proceed.
    ''' </summary>
    Function ContinueWithInvalidTime() As Boolean
    Sub GetClients()
    Sub GetUsers()
    Sub GetPractitioners()
    ReadOnly Property StatusIDDefault As Integer
    Sub GetConsultationItems()
    ''' <summary>
    ''' Paired with WorkHoursEndTime as TimeSpan values, giving the start and end of the
    ''' working-hours window.
    ''' </summary>
    ReadOnly Property WorkHoursStartTime As TimeSpan
    ReadOnly Property WorkHoursEndTime As TimeSpan

    ReadOnly Property AllowAppointmentConflicts As Boolean

    Property SMSReminder() As Boolean

    Property EmailReminder() As Boolean

    Property PhoneReminder() As Boolean

    Property schedular() As MPSchedulerControl

    ReadOnly Property practitionerSchedule() As SchedulerStorage

    Property apt() As Appointment

    Property aptReminder() As AppointmentReminder


    Property ClientGUID() As Guid

End Interface
