' Defines the appointment book view. It exposes the XPO collections it displays: appointments,
' notes, locations, statuses, users, tasks, incoming SMS, online bookings and the waiting list. It
' also carries the current user, the selected date and the shown time intervals, and offers
' queries for a client's balance and for appointment invoice and quote links.
Imports vellaLix
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports vellaLix.Data
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraEditors
Imports MPLicense

Public Interface IAppointmentBook

    Property AppointmentList As XPCollection(Of Appointments)
    ''' <summary>
    ''' Maps a Guid key to an integer colour value for consultations.
    ''' </summary>
    Property ConsultColourList() As Dictionary(Of Guid, Integer)
    Property NotesList() As XPCollection(Of Notes)
    Property Practitioners() As XPView

    ReadOnly Property UserID() As Integer
    ReadOnly Property SelectedDate() As Date

    Property AppointmentGUID() As Guid

    ReadOnly Property AvailableHoursSchedulerStorage() As SchedulerStorage

    Sub CalendarsUpdated()
    Property LocationList() As XPCollection(Of Locations)
    Property OnlineBookingList() As XPCollection(Of Data.OnlineBooking)
    Property StatusList() As XPCollection(Of AppointmentStatus)

    ''' <summary>
    ''' Paired with CurrentInterval so an implementer can hold both the previous and the current
    ''' visible time range.
    ''' </summary>
    Property OldInterval() As TimeInterval
    Property CurrentInterval() As TimeInterval

    Property UserList() As XPCollection(Of Users)

    Property TaskList() As XPCollection(Of Task)

    Property IncomingSMSList() As XPCollection(Of Task)

    Property WaitingList() As XPCollection(Of Data.WaitingList)

    ''' <summary>
    ''' Answers only yes or no, where ClientOutstandingBalance below returns the amount for the same
    ''' client Guid.
    ''' </summary>
    Function ClientHasOutstandingBalance(ByVal cGuid As Guid) As Boolean

    Function ClientOutstandingBalance(ByVal cGuid As Guid) As Decimal

    ReadOnly Property schAppointments() As MPSchedulerControl
    Function IsAppointmentInvoiced(ByVal Appointment As Appointments) As Boolean
    Function IsAppointmentLinkedToQuote(ByVal Appointment As Appointments) As Boolean
    Sub UpdateSchedule()

    Sub CheckForNewAppointments()

    Property TimeChecked() As Boolean

    ReadOnly Property MPS As MPSettings

    Property IncomingSecureMessageList() As List(Of SecureMessageDetails)

    Function GetClient(ByVal clientGuid As Guid) As Client
End Interface
