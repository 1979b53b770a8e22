' Defines the appointment reminders view. It exposes the appointments and the SMS contact records
' it works on. It also supplies mail and SMS sender details, the country code, an ISMSHelper and
' settings for sending reminders. Its override functions and address getters let the implementer
' supply values per reminder.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface IAppointmentsReminders
    Property AppointmentList() As XPCollection(Of Appointments)
    Property Appointment() As Appointments
    Property AppointmentReminder() As AppointmentReminder

    Property SMSMessageList() As XPCollection(Of Contacts)
    Property SMSMessage() As Contacts

    ''' <summary>
    ''' Write-only: the view only receives the SMS result codes, as a DataTable.
    ''' </summary>
    WriteOnly Property SMSResultCodeList() As DataTable

    WriteOnly Property ClientList() As ICollection(Of UserVisibleClientList)

    ReadOnly Property SMTPHostIDAddress() As String


    ReadOnly Property UserName() As String

    ReadOnly Property UserID() As Integer

    ReadOnly Property SMSUsername() As String

    ReadOnly Property SMSPassword() As String

    ReadOnly Property SMSHeader() As String

    ReadOnly Property SendFromEmailAddress() As String

    ReadOnly Property CountryCode() As String

    ''' <summary>
    ''' Returns a Boolean decided by the implementer; SendSMSOverride below does the same for SMS.
    ''' </summary>
    Function SendEmailOverride() As Boolean
    Function GetEmailAddress() As String


    Function SendSMSOverride() As Boolean

    ReadOnly Property SMSHelper() As ISMSHelper

    ReadOnly Property MPS() As MPSettings

    ''' <summary>
    ''' Returns a mobile number as a string, matching GetEmailAddress for email.
    ''' </summary>
    Function GetMobileNumber() As String
End Interface
