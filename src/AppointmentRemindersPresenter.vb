' Drives an appointment-reminders view. Construction pushes the client list and an SMS result-code
' lookup to the view. GetSMSMessages lists stored SMS contact records for AppointmentDate. The
' Send methods remind the client of the appointment the view currently holds, in one order:
' checks, a resend confirmation from the view, recipient lookup with the view as fallback,
' GetTemplate filling Message, MessageTransformer rewriting it, the send, then
' UpdateAppointmentReminderInfo setting the sent flag. Appointment, AppointmentReminder and
' SMSMessage keep no state here and read or write the view directly.
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraEditors
Imports System.Windows.Forms

<System.Serializable()> _
Public Class AppointmentRemindersPresenter

#Region " Constructors "

    ''' <summary>
    ''' Target of every list and result this class produces, and the source of the current
    ''' appointment, reminder record, SMS helper and mail settings.
    ''' </summary>
    Private _view As IAppointmentsReminders
    ''' <summary>
    ''' Created on first use through UOWSMS; it owns the collection from GetSMSMessages, so edits
    ''' made to those contacts are saved by UpdateContacts.
    ''' </summary>
    Private _uowSMS As UnitOfWork
    Private _reminderType As ApplicationEnums.ReminderType
    ''' <summary>
    ''' Set from the appointment before each template lookup; GetTemplate loads the Users record
    ''' with this key to find the saved template choice.
    ''' </summary>
    Private _practitionerID As Integer

    ''' <summary>
    ''' Most recent collection built by GetSMSMessages; it stays as it was when DateType is neither
    ''' 0 nor 1.
    ''' </summary>
    Private _smsMessageList As XPCollection(Of Data.Contacts)

    'Variables for SMS Reports
    Private _appointmentDate As Date
    ''' <summary>
    ''' Holds the raw template text after GetTemplate, then the appointment-specific text produced
    ''' by MessageTransformer, which is the text actually sent.
    ''' </summary>
    Private _message As String
    ''' <summary>
    ''' Filled only for email templates; SMS template lookups leave the previous subject in place.
    ''' </summary>
    Private _messageSubject As String

    Public Sub New(ByVal view As IAppointmentsReminders)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        GetClients()
        GetSMSResultCodes()
    End Sub

#End Region


#Region " Getter Methods "

    Public Sub GetClients()
        _view.ClientList = Data.PermissionsManager.ClientList(False, False, False, False, False)
    End Sub


    ''' <summary>
    ''' Method to get the SMS Result Codes and their Descriptions.  
    ''' Used to generate the repositoryitemLookupEdit.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetSMSResultCodes()
        ' ID holds each code's integer value and Value its description, one row per entry in
        ' SMSResultCodeMetaData.Values.
        Dim dt As New DataTable
        dt.Columns.Add("ID", System.Type.GetType("System.Int32"))
        dt.Columns.Add("Value", System.Type.GetType("System.String"))

        Dim ResultCodeValues As Array = Data.SMSResultCodeMetaData.Values
        Dim Value As Data.SMSResultCode

        With dt
            .BeginLoadData()
            Dim row As DataRow
            For Each Value In ResultCodeValues
                row = dt.NewRow
                row(0) = Value
                row(1) = Data.SMSResultCodeMetaData.GetDescription(Value)
                .Rows.Add(row)
                row = Nothing
            Next
            .EndLoadData()
        End With

        _view.SMSResultCodeList = dt
    End Sub

    ''' <summary>
    ''' DateType 0 matches contacts whose ReminderAppointmentDate equals AppointmentDate, 1 matches
    ''' on ContactDate, and both also require ContactTypes = 3. Because this is an equality test,
    ''' any time part on either side must match too, and AppointmentDate must be set before calling.
    ''' </summary>
    Public Sub GetSMSMessages(ByVal DateType As Integer)
        Select Case DateType
            Case 0
                _smsMessageList = New XPCollection(Of Data.Contacts)(UOWSMS, (Data.Contacts.Fields.ReminderAppointmentDate = AppointmentDate) And (Data.Contacts.Fields.ContactTypes = 3))
            Case 1
                _smsMessageList = New XPCollection(Of Data.Contacts)(UOWSMS, (Data.Contacts.Fields.ContactDate = AppointmentDate) And (Data.Contacts.Fields.ContactTypes = 3))
        End Select
        ' For any other DateType the view receives the earlier collection again, or Nothing if
        ' none was ever built.
        _view.SMSMessageList = _smsMessageList
    End Sub

#End Region

#Region " Properties "

#Region "Public "

    Public Property ActiveReminderType() As ApplicationEnums.ReminderType
        Get
            Return _reminderType
        End Get
        Set(ByVal Value As ApplicationEnums.ReminderType)
            _reminderType = Value
        End Set
    End Property

    Public Property PractitionerID() As Integer
        Get
            Return _practitionerID
        End Get
        Set(ByVal Value As Integer)
            _practitionerID = Value
        End Set
    End Property

    Public Property AppointmentDate() As Date
        Get
            Return _appointmentDate
        End Get
        Set(ByVal Value As Date)
            _appointmentDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through to the view; the Send methods read the client, practitioner and appointment
    ''' GUID from it.
    ''' </summary>
    Public Property Appointment() As vellaLix.Data.Appointments
        Get
            Return _view.Appointment
        End Get
        Set(ByVal value As vellaLix.Data.Appointments)
            _view.Appointment = value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through to the view; UpdateAppointmentReminderInfo replaces the view's object with one
    ''' freshly loaded and committed.
    ''' </summary>
    Public Property AppointmentReminder() As vellaLix.Data.AppointmentReminder
        Get
            Return _view.AppointmentReminder
        End Get
        Set(ByVal Value As vellaLix.Data.AppointmentReminder)
            _view.AppointmentReminder = Value
        End Set
    End Property


    Public Property SMSMessage() As Data.Contacts
        Get
            Return _view.SMSMessage
        End Get
        Set(ByVal Value As Data.Contacts)
            _view.SMSMessage = Value
        End Set
    End Property


#End Region


#Region "Private"

    ''' <summary>
    ''' Lazily creates a unit of work on the default data layer; assigning Nothing makes the next
    ''' read create a new, empty one.
    ''' </summary>
    Private Property UOWSMS() As UnitOfWork
        Get
            If IsNothing(_uowSMS) Then _uowSMS = New UnitOfWork(XpoDefault.DataLayer)
            Return _uowSMS
        End Get
        Set(ByVal Value As UnitOfWork)
            _uowSMS = Value
        End Set
    End Property

#End Region

#End Region


#Region " Sms Credit checking "

    ''' <summary>
    ''' Warns only when the provider setting equals one specific provider name and credit warnings
    ''' are on, and then only if ShowCreditWarning agrees. The balance shown comes from a separate
    ''' QueryBalance call made after that decision.
    ''' </summary>
    Public Sub CheckCreditWarning(ByVal MPS As MPSettings)

        Dim strSyncMessage As String
        Dim smsInfo As SMSInfoMessageMedia

        If MPS.SMSProvider = "MessageMedia" And MPS.MessageMediaCreditWarning Then

            smsInfo = New SMSInfoMessageMedia
            If smsInfo.ShowCreditWarning(MPS) Then
                strSyncMessage = ""
                ' Computers that sync get an extra line asking the user to sync so the balance
                ' shown is current.
                If MPS.ComputerSyncs Then  'Used in public health masterpages instead of Full Version
                    strSyncMessage = Environment.NewLine & "Your credits are low. Please press Sync All to ensure that you have the most up to date Jallevio SMS Credit Balance."
                End If
                Dim balance = smsInfo.QueryBalance()
                XtraMessageBox.Show("You have " & balance & " Jallevio SMS credits remaining." & strSyncMessage, "Jallevio SMS credits", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If


        End If


    End Sub


#End Region

#Region " Send Appointment Reminders "

    ''' <summary>
    ''' Sends nothing; only records that a phone reminder was made.
    ''' </summary>
    Public Sub SendAppointmentPhone()
        UpdateAppointmentReminderInfo(ApplicationEnums.ReminderType.Phone)
    End Sub


    ''' <summary>
    ''' Sends a single appointment SMS Reminder for the selected 
    ''' appointment if it has not already been sent.
    ''' </summary>
    ''' <param name="MPS">CurrentUser Settings</param>
    ''' <remarks></remarks>
    Public Function SendAppointmentSMS(ByVal MPS As MPSettings, ByVal ReminderType As ApplicationEnums.ReminderType, Optional ByRef errorStr As String = "") As Boolean

        ' Returns False when the user declines a resend or no template is found (errorStr then
        ' holds guidance), and True once sent and flagged. Missing account details, no internet,
        ' no mobile number or an ERR result raise ApplicationException. The resend check applies
        ' only to ReminderSMS, so confirmations are sent without it.
        Dim smsAppt As ISMS = New uSMS(_view.SMSHelper)
        Dim mobileNumber As String

        'Need to check if the SMSHelper has got been populated with the Username, Password, SMS Header. 
        'Ref:   - 3447
        If Not _view.SMSHelper.SMSDetailsEntered Then
            Throw New ApplicationException("SMS Account Information has not been entered in the Options form.")
        End If

        'Need to check if there is a internet connection before attempting to access the SMS message class.
        If smsAppt.CheckInternet = False Then
            Throw New ApplicationException("Unable to connect to the SMS Service Provider." & vbNewLine & "Please check your internet connection is active and double check that the SMS Account details (inc username and password) are correctly entered.")
        End If

        'Ref:0-91
        'Check to see if the sms has already been sent before sending the SMS again.
        If AppointmentReminder.AppointmentSMSReminderSent And ReminderType = ApplicationEnums.ReminderType.ReminderSMS Then

            If Not _view.SendSMSOverride() Then
                Return False
            End If

        End If

        'SMS Details are checked by vellaLixRules
        mobileNumber = smsAppt.GetMobilePhone(Appointment.Client.ClientGUID)

        ' The database number comes first; an empty result asks the view, and only if that is
        ' empty too is an exception raised naming the client. In VB a Nothing string also compares
        ' equal to String.Empty here.
        If mobileNumber = String.Empty Then
            mobileNumber = _view.GetMobileNumber()
            If mobileNumber = String.Empty Then
                Throw New ApplicationException(String.Format("There is no Mobile Number in the database for Client {0}.", Appointment.Client.ClientFirstLastName))
            End If
        End If

        ' GetTemplate keys its lookup on this, so the saved template comes from the appointment's
        ' practitioner.
        PractitionerID = Appointment.PractitionerID
        ' errorStr is passed on ByRef so the caller receives the message about where to enter a
        ' missing template.
        If Not GetTemplate(ReminderType, errorStr) Then
            Return False
        End If

        ' This gets the untransformed template text; the transformed text is passed to SendMessage
        ' as an argument, and only the email branch later sets MessageBody again.
        smsAppt.MessageBody = Me.Message

        Dim t As New MessageTransformer()
        ' Rewrites the template for this appointment from its GUID, the view's user name and the
        ' default date format; every send path below uses the result.
        Message = t.ProcessReminderMessage(Me.Message, Appointment.AppointmentGUID, _view.UserName, _view.MPS.DefaultDateFormat)

        Dim result As String
        ' Any reply option except Email sends through the SMS service, whose returned string is
        ' tested below; Email mails the text to an address formed from the mobile number.
        If _view.SMSHelper.ReplyOption <> SMS.ReplyOptionType.Email Then
            result = smsAppt.SendMessage(Me.Message, mobileNumber, _view.SMSHeader, Appointment.Client.ClientGUID, Appointment.AppointmentGUID, False, _view.SMSHelper.ReplyOption)
        Else

            'SMTP Server and from address are required when sending SMS via email
            Dim email As New uEmail(MPS)
            ' The stored number is used unchanged as the mailbox name at a fixed gateway domain,
            ' so any spaces or punctuation kept with it go into the address.
            Dim smsEmailAddress As String = String.Format("{0}@email.smsglobal.com", mobileNumber)
            email.MessageBody = Me.Message
            email.SMTPConfirmationSubjectLine = "Email2SMS"
            email.SMTPSendFromAddress = _view.SendFromEmailAddress
            email.SMTPServer = _view.SMTPHostIDAddress
            email.Sendername = _view.UserName


            Dim addresses As New List(Of String)
            addresses.Add(smsEmailAddress)


            ' A failed mail maps to "ERR" so the common check below raises the error.
            If Not email.SendEmailEx(addresses, Me.Message, uEmail.EmailMessageType.Confirmation, Nothing, False, True, "") Then
                result = "ERR"
            Else

                'Need to check if the message has been sent or failed.  
                'For Email2SMS there is no immediate reply to indicate if the message has been sent or 
                'there was an error in sending the sms.  
                result = "EMAIL2SMS_OK"
                ' This route gives no service reply, so success is assumed and the contact history
                ' entry is added here with the transformed text.
                smsAppt.MessageBody = Me.Message
                smsAppt.AddToContactHistory(Appointment.Client.ClientGUID, Appointment.AppointmentGUID, mobileNumber, False)
            End If

        End If

        ' Any result not starting with ERR counts as success, an empty string included. An SMS
        ' result of "ERR: bad number" throws with that text after two line breaks.
        If Left(result, 3) <> "ERR" Then
            UpdateAppointmentReminderInfo(ReminderType)
            Return True
        Else
            Throw New ApplicationException(String.Format("Error sending Reminder to {0}. Error Message Details follow." & vbNewLine & vbNewLine & "{1}", Appointment.Client.ClientFirstLastName, result))
        End If


    End Function

    ''' <summary>
    ''' Sends a single appointment eMail Reminder for the selected 
    ''' appointment if it has not already been sent.
    ''' </summary>
    ''' <param name="MPS">CurrentUser Settings</param>
    Public Function SendAppointmentEmail(ByVal MPS As MPSettings) As Boolean

        ' Same order as the SMS path minus the account-details check. Returns False when the user
        ' declines a resend, no template is found, or SendEmailEx fails; only a successful send
        ' sets the email flag. No internet or no address raises ApplicationException.
        Dim email As New uEmail(MPS)
        Dim emailAddress As String

        If Not email.CheckInternet() Then Throw New ApplicationException("Internet Connection not detected")

        'Ref:0-91
        'Check to see if the email has already been sent before sending the notification again.
        If AppointmentReminder.AppointmentEmailReminderSent Then

            If Not _view.SendEmailOverride() Then
                Return False
            End If

        End If

        emailAddress = email.GetEmailAddress(Appointment.Client.ClientGUID)

        If emailAddress = String.Empty Then

            emailAddress = _view.GetEmailAddress()
            If emailAddress = String.Empty Then
                Throw New ApplicationException(String.Format("There is no Email Address in the database for Client {0}.", Appointment.Client.ClientFirstLastName))
            End If
        End If

        PractitionerID = Appointment.PractitionerID

        ' Called without errorStr, so when no template exists the caller only sees False, without
        ' the guidance text.
        If Not GetTemplate(ApplicationEnums.ReminderType.EMail) Then Return False

        ' MessageBody receives the untransformed template; the transformed text below is what is
        ' passed to SendEmailEx.
        email.MessageBody = Me.Message
        email.SMTPConfirmationSubjectLine = Me.MessageSubject
        email.SMTPSendFromAddress = _view.SendFromEmailAddress
        email.SMTPServer = _view.SMTPHostIDAddress
        email.Sendername = _view.UserName

        Dim t As New MessageTransformer()
        Message = t.ProcessReminderMessage(Me.Message, Appointment.AppointmentGUID, _view.UserName, _view.MPS.DefaultDateFormat)

        Dim addresses As New List(Of String)
        addresses.Add(emailAddress)

        If email.SendEmailEx(addresses, Me.Message, uEmail.EmailMessageType.Confirmation, Nothing, False, False, "") Then
            UpdateAppointmentReminderInfo(ApplicationEnums.ReminderType.EMail)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reloads the reminder record keyed by the appointment's GUID in a short-lived unit of work,
    ''' sets one flag, commits and disposes it; the view then holds this reloaded object. A reminder
    ''' record must exist for that key, or setting the flag fails.
    ''' </summary>
    Private Sub UpdateAppointmentReminderInfo(ByVal TypeOfReminder As ApplicationEnums.ReminderType)

        Dim uow As New UnitOfWork(XpoDefault.DataLayer)
        AppointmentReminder = uow.GetObjectByKey(Of Data.AppointmentReminder)(_view.Appointment.AppointmentGUID)

        Select Case TypeOfReminder
            Case ApplicationEnums.ReminderType.EMail
                AppointmentReminder.AppointmentEmailReminderSent = True
            Case ApplicationEnums.ReminderType.ReminderSMS
                AppointmentReminder.AppointmentSMSReminderSent = True
            Case ApplicationEnums.ReminderType.Phone
                AppointmentReminder.AppointmentPhoneReminderSent = True
            ' All, and any type not listed such as ConfirmationSMS, sets no flag; the commit then
            ' has nothing from here to save.
            Case ApplicationEnums.ReminderType.All
                'Do nothing
        End Select

        uow.CommitChanges()
        uow.Dispose()
    End Sub

    ''' <summary>
    ''' The user's saved template for the type is used first, then the template for
    ''' ContactTypeID = CInt(MessageType) with DefaultTemplate = 1. If the saved ID no longer
    ''' matches a template, it is reset to 0 and committed, and the lookup runs again using the
    ''' default (confirmations use the default without resetting it).
    ''' </summary>
    Private Function GetTemplate(ByVal MessageType As ApplicationEnums.ReminderType, Optional ByRef errorStr As String = "") As Boolean

        '*** also used for confirmation templates

        Dim uow As New UnitOfWork
        Dim RecallEntry As Data.Users
        ' The Users record keyed by PractitionerID carries the saved email and SMS template IDs.
        RecallEntry = uow.GetObjectByKey(Of Data.Users)(PractitionerID)

        Dim tmplt As XPCollection(Of Data.Templates)
        Dim trow As Data.Templates = Nothing
        ' Templates are read in their own unit of work, so committing uow saves only the reset
        ' template setting.
        Dim uowTemplate As New UnitOfWork

        ' The enum value itself is used as ContactTypeID, so each reminder type's integer must
        ' match its contact type's ID.
        Dim defaultTmpltCriteria As CriteriaOperator = CriteriaOperator.Parse(String.Format("ContactTypeID = {0} AND DefaultTemplate = 1", CInt(MessageType)))

        Select Case MessageType
            Case ApplicationEnums.ReminderType.EMail
                If IsDBNull(RecallEntry.UserEmailTemplate) OrElse RecallEntry.UserEmailTemplate.Equals(0) Then
                    tmplt = New XPCollection(Of Data.Templates)(uowTemplate, defaultTmpltCriteria)
                    If tmplt.Count = 0 Then
                        errorStr = "Please go to Data Maintenance > Reminder Templates to enter the Email Reminder Template."
                        Return False
                    End If
                    ' No sort is given, so with several default templates the first one the
                    ' collection returns is used.
                    trow = tmplt(0)
                Else
                    Dim userTmpltCriteria As CriteriaOperator = CriteriaOperator.Parse(String.Format("ContactTypeID = {0} AND TemplateID = {1}", CInt(MessageType), RecallEntry.UserEmailTemplate))
                    trow = uowTemplate.FindObject(Of Data.Templates)(userTmpltCriteria)
                    If IsNothing(trow) Then
                        ' Resetting to 0 and recursing makes the next call take the default
                        ' branch, which ends the recursion; the reset is committed so later sends
                        ' skip the stale ID.
                        RecallEntry.UserEmailTemplate = 0
                        uow.CommitChanges()
                        Return GetTemplate(ApplicationEnums.ReminderType.EMail)
                    End If
                End If

            Case ApplicationEnums.ReminderType.ReminderSMS
                If IsDBNull(RecallEntry.UserSMSTemplate) OrElse RecallEntry.UserSMSTemplate.Equals(0) Then
                    tmplt = New XPCollection(Of Data.Templates)(uowTemplate, defaultTmpltCriteria, Nothing)
                    If tmplt.Count = 0 Then
                        errorStr = "Please go to Data Maintenance > Reminder Templates to enter the SMS Reminder Template."
                        Return False
                    End If
                    trow = tmplt(0)
                Else
                    Dim userTmpltCriteria As CriteriaOperator = CriteriaOperator.Parse(String.Format("ContactTypeID = {0} AND TemplateID = {1} ", CInt(MessageType), RecallEntry.UserSMSTemplate))
                    trow = uowTemplate.FindObject(Of Data.Templates)(userTmpltCriteria)
                    If IsNothing(trow) Then
                        RecallEntry.UserSMSTemplate = 0
                        uow.CommitChanges()
                        Return GetTemplate(ApplicationEnums.ReminderType.ReminderSMS, errorStr)
                    End If
                End If

            ' Confirmations read the same UserSMSTemplate setting as SMS reminders but filter
            ' on their own ContactTypeID. A saved reminder template therefore does not match
            ' here; the setting is kept and the default confirmation template is used.
            Case ApplicationEnums.ReminderType.ConfirmationSMS
                If IsDBNull(RecallEntry.UserSMSTemplate) OrElse RecallEntry.UserSMSTemplate.Equals(0) Then
                    tmplt = New XPCollection(Of Data.Templates)(uowTemplate, defaultTmpltCriteria, Nothing)
                    If tmplt.Count = 0 Then
                        errorStr = "Please go to Data Maintenance > Reminder Templates to enter the Confirmation Template."
                        Return False
                    End If
                    trow = tmplt(0)
                Else
                    Dim userTmpltCriteria As CriteriaOperator = CriteriaOperator.Parse(String.Format("ContactTypeID = {0} AND TemplateID = {1} ", CInt(MessageType), RecallEntry.UserSMSTemplate))
                    trow = uowTemplate.FindObject(Of Data.Templates)(userTmpltCriteria)
                    If IsNothing(trow) Then
                        trow = uowTemplate.FindObject(Of Data.Templates)(defaultTmpltCriteria)
                        If IsNothing(trow) Then
                            errorStr = "Please go to Data Maintenance > Reminder Templates to enter the Confirmation Template."
                            Return False
                        End If
                    End If
                End If

        End Select

        ' Only EMail, ReminderSMS and ConfirmationSMS assign trow; any other MessageType arrives
        ' here with trow still Nothing.
        Me.Message = trow.TemplateText

        If MessageType = ApplicationEnums.ReminderType.EMail Then Me.MessageSubject = trow.MessageSubjectLine

        Return True

    End Function


    ''' <summary>
    ''' Without an internet connection no query is made and NotProcessed is returned, so offline
    ''' looks the same as an unprocessed message.
    ''' </summary>
    Public Function CheckSMSResultCode(ByVal SMSMsgID As String) As Data.SMSResultCode

        Dim smsInternet As New uSMS(_view.SMSHelper)

        If smsInternet.CheckInternet Then
            Return smsInternet.GetMsgResult(SMSMsgID)
        Else
            Return Data.SMSResultCode.NotProcessed
        End If


    End Function

    Public Sub UpdateContacts()
        ' Commits the unit of work holding the GetSMSMessages collection; if none was loaded,
        ' UOWSMS creates an empty one and nothing is saved.
        UOWSMS.CommitChanges()
    End Sub

#End Region

#Region " SMS Templates "


    Public Property Message() As String
        Get
            Return _message
        End Get

        Set(ByVal Value As String)
            _message = Value
        End Set

    End Property

    Public Property MessageSubject() As String
        Get
            Return _messageSubject
        End Get

        Set(ByVal Value As String)
            _messageSubject = Value
        End Set

    End Property
#End Region

End Class
