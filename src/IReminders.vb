' Reminder contract: it exchanges appointments, the selected row and SMS contact records, supplies
' mail, SMS, user and country settings, and offers email and SMS override checks and contact
' lookups.
Imports DevExpress.Xpo
Imports System.Collections.Generic

Public Interface IReminders

    Property AppointmentList() As DataTable
    Property SelectedRow() As DataRow
    Property SMSMessageList() As XPCollection(Of Data.Contacts)
    Property SMSMessage() As Data.Contacts
    WriteOnly Property SMSResultCodeList() As DataTable
    ''' <summary>
    ''' Sending settings are read-only here, so the implementer supplies them and callers cannot
    ''' change them through this contract.
    ''' </summary>
    ReadOnly Property SMTPHostIDAddress() As String
    ReadOnly Property UserName() As String
    ReadOnly Property UserID() As Integer
    ReadOnly Property SMSUsername() As String
    ReadOnly Property SMSPassword() As String
    ReadOnly Property SMSHeader() As String
    ReadOnly Property SendFromEmailAddress() As String
    ReadOnly Property CountryCode() As String
    Function SendEmailOverride() As Boolean
    Function GetEmailAddress() As String
    Function SendSMSOverride() As Boolean
    ''' <summary>
    ''' Gives access to the ISMSHelper, whose own members also expose the SMS username and password.
    ''' </summary>
    ReadOnly Property SMSHelper() As ISMSHelper
    Function GetMobileNumber() As String
    WriteOnly Property ClientList() As ICollection(Of Data.UserVisibleClientList)
    ReadOnly Property MPS() As MPSettings

End Interface
