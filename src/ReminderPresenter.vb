Imports vellaLix.Data
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraEditors
Imports System.Windows.Forms

''' <summary>
''' Presents appointment reminders for one date and sends SMS or email reminders for the view's
''' selected row. GetTemplate fills Message and MessageSubject, the send methods merge and hand that
''' text to a sender, and UpdateAppointmentReminderInfo then records the sent flag.
''' </summary>
<Serializable()> Public Class ReminderPresenter

    ''' <summary>
    ''' GetTemplate casts a member to Integer to get its ContactTypeID, so EMail gives 2 and SMS
    ''' gives 3.
    ''' </summary>
    Public Enum ReminderType
        All
        Phone
        EMail
        SMS
    End Enum

    ''' <summary>
    ''' {0} takes the ODBC timestamp literal built by GetAppointments and {1} takes the current
    ''' user's ID. Rows are returned only for uncancelled appointments on that date that have an SMS
    ''' or email reminder flag. The client must also have a ClientAccess row for that user with
    ''' Demographics above zero. ClientFirstLastName puts a non-empty preferred name in brackets:
    ''' first Ann, preferred Annie and last Lee give "Ann (Annie) Lee", while a null or empty
    ''' preferred name gives "Ann Lee".
    ''' </summary>
    Private Const STR_SELECTAppointmentsAppointmentGUIDClientFirstName_NETWORK As String = "SELECT Appointments.AppointmentGUID, Client.FirstName + ( CASE WHEN ISNULL(Client.PreferredName, '') = '' THEN ' ' ELSE ' (' + Client.PreferredName + ') ' END ) + Client.LastName AS ClientFirstLastName, Appointments.ClientGUID, Appointments.AppointmentDate, Appointments.AppointmentStartTime, AppointmentReminder.AppointmentSMSReminder, AppointmentReminder.AppointmentSMSReminderSent, AppointmentReminder.AppointmentEmailReminder, AppointmentReminder.AppointmentEmailReminderSent, " & _
" Users.UserFirstName + ' ' + Users.UserLastName AS PractitionerName , Users.UserID " & _
   "FROM Appointments INNER JOIN AppointmentReminder ON Appointments.AppointmentGUID = AppointmentReminder.AppointmentGUID INNER JOIN " & _
        "Client ON Appointments.ClientGUID = Client.ClientGUID INNER JOIN Users ON Appointments.PractitionerID = Users.UserID " & _
        "WHERE (Appointments.AppointmentCancelled = 0) AND Appointments.AppointmentDate = {0} AND (AppointmentReminder.AppointmentSMSReminder = 1 OR AppointmentReminder.AppointmentEmailReminder = 1)" & _
            " AND Appointments.ClientGUID in (SELECT ClientGUID FROM ClientAccess WHERE ClientAccess.UserID = {1} AND Demographics > 0)"

    Private _view As IReminders
    ''' <summary>
    ''' Each UpdateAppointmentReminderInfo call creates this unit anew and disposes it before
    ''' returning.
    ''' </summary>
    Private _uowApptReminder As UnitOfWork
    Private _AppointmentReminderList As DataTable
    Private _SMSMessageList As XPCollection(Of Contacts)
    Private _ActiveReminderType As ReminderType
    Private _PractitionerID As Integer
    Private _AppointmentDate As Date
    Private _AppointmentReminder As vellaLix.Data.AppointmentReminder
    Private _SMSMessage As Contacts
    ''' <summary>
    ''' Holds the template text that GetTemplate loads, which is then overwritten with the merged
    ''' text during a send.
    ''' </summary>
    Private _Message As String
    Private _MessageSubject As String
    ''' <summary>
    ''' Backing field for UOWSMS, created on first use and then kept so that UpdateContacts commits
    ''' the same Contacts that GetSMSMessages loaded.
    ''' </summary>
    Private _uOWSMS As UnitOfWork

    Public Sub New(view As IReminders)
        _view = view
        Init()
    End Sub

    Private Sub Init()

        ' Both lists are pushed to the view during construction, so the view must be able to
        ' accept them before the presenter exists.
        GetSMSResultCodes()
        GetClientList()
    End Sub
    ''' <summary>
    ''' Builds an ID/Value table with one row for each value in SMSResultCodeMetaData.Values, using
    ''' its description as the display text.
    ''' </summary>
    Private Sub GetSMSResultCodes()
        Dim dtCodes As New DataTable
        Dim resultcode As SMSResultCode
        dtCodes.Columns.Add("ID", Type.GetType("System.Int32"))
        dtCodes.Columns.Add("Value", Type.GetType("System.String"))
        With dtCodes
            ' BeginLoadData suspends notifications and constraint checks during the bulk add, and
            ' EndLoadData turns them back on.
            .BeginLoadData()
            For Each scrc As Integer In SMSResultCodeMetaData.Values
                resultcode = scrc
                Dim row As DataRow = dtCodes.NewRow()
                row(0) = resultcode
                row(1) = SMSResultCodeMetaData.GetDescription(resultcode)
                .Rows.Add(row)
            Next
            .EndLoadData()
        End With
        _view.SMSResultCodeList = dtCodes
    End Sub
    Private Sub GetClientList()
        _view.ClientList = PermissionsManager.ClientList(False, False, False, False, False)
    End Sub
    Public Sub GetAppointments()
        Dim dt As New DataTableBuilder
        ' This local shadows the field of the same name. The property value is written as {ts
        ' 'yyyy-MM-dd HH:mm:ss'} with the invariant culture, so regional settings cannot change
        ' the literal; a midnight date gets the time part 00:00:00.
        Dim _AppointmentDate As String = String.Format("{{ts '{0}'}}", Me.AppointmentDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        ' The query filters by the logged-in user's ID, not by the PractitionerID property.
        Dim _SELECTAppointmentsAppointmentGUIDClientFirstName As String = String.Format(STR_SELECTAppointmentsAppointmentGUIDClientFirstName_NETWORK, _AppointmentDate, PermissionsManager.CurrentUser.UserID)
        _view.AppointmentList = dt.GetDataTable(_SELECTAppointmentsAppointmentGUIDClientFirstName)

    End Sub
    ''' <summary>
    ''' DateType 0 matches contacts whose reminder appointment date equals AppointmentDate, and 1
    ''' matches those whose contact date does. Any other value leaves _SMSMessageList as it was and
    ''' pushes it to the view again.
    ''' </summary>
    Public Sub GetSMSMessages(DateType As Integer)

        'Return all Bp SMS Messages sent on AppointmentDate or AppointmentDate

        Select Case DateType
            Case 0
                ' Loading through the shared UOWSMS lets UpdateContacts save any changes the view
                ' makes to these contacts.
                _SMSMessageList = New XPCollection(Of Contacts)(UOWSMS, (Contacts.Fields.ReminderAppointmentDate = AppointmentDate) _
                And (Contacts.Fields.ContactTypes = 3))
            Case 1
                _SMSMessageList = New XPCollection(Of Contacts)(UOWSMS, (Contacts.Fields.ContactDate = AppointmentDate) _
                And (Contacts.Fields.ContactTypes = 3))
        End Select


        _view.SMSMessageList = _SMSMessageList

    End Sub
    Public Property AppointmentReminderList As DataTable
        Get
            Return _AppointmentReminderList
        End Get
        Set(ByVal value As DataTable)
            _AppointmentReminderList = value
        End Set
    End Property
    Public Property [SMSMessageList] As XPCollection(Of Contacts)
        Get
            Return _SMSMessageList
        End Get
        Set(ByVal value As XPCollection(Of Contacts))
            _SMSMessageList = value
        End Set
    End Property
    Public Property ActiveReminderType As ReminderType
        Get
            Return _ActiveReminderType
        End Get
        Set(ByVal value As ReminderType)
            _ActiveReminderType = value
        End Set
    End Property
    Public Property PractitionerID As Integer
        Get
            Return _PractitionerID
        End Get
        Set(value As Integer)
            _PractitionerID = value
        End Set
    End Property
    Public Property AppointmentDate As Date
        Get
            Return _AppointmentDate
        End Get
        Set(value As Date)
            _AppointmentDate = value
        End Set
    End Property
    Public Property AppointmentReminder As vellaLix.Data.AppointmentReminder
        Get
            Return _AppointmentReminder
        End Get
        Set(value As vellaLix.Data.AppointmentReminder)
            _AppointmentReminder = value
        End Set
    End Property
    Public Property SMSMessage As Contacts
        Get
            Return _SMSMessage
        End Get
        Set(value As Contacts)
            _SMSMessage = value
        End Set
    End Property
    ''' <summary>
    ''' A warning appears only when the provider setting is exactly "MessageMedia", the credit
    ''' warning option is on and ShowCreditWarning agrees. The balance is queried again for the
    ''' message text, and computers set to sync also get a hint to sync first.
    ''' </summary>
    Public Sub [CheckCreditWarning](MPS As MPSettings)
        If MPS.SMSProvider = "MessageMedia" And MPS.MessageMediaCreditWarning Then
            Dim MMInfo As New SMSInfoMessageMedia
            If MMInfo.ShowCreditWarning(MPS) Then
                Dim msg As String = ""
                If MPS.ComputerSyncs Then
                    msg = Environment.NewLine + "Your credits are low. Please press Sync All to ensure that you have the most up to date Bp SMS Credit Balance."
                End If
                XtraMessageBox.Show("You have " & MMInfo.QueryBalance() & " Bp SMS credits remaining." & msg, "Bp SMS credits", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True once a message is sent and the sent flag saved. Returns False when the row was
    ''' already sent and no override is set, or when no template is found. Throws for missing
    ''' account details, no connection, no mobile number or a provider error.
    ''' </summary>
    Public Function SendAppointmentSMS(MPS As MPSettings) As Boolean

        Dim smsSender As ISMS = New uSMS(_view.SMSHelper)
        If Not _view.SMSHelper.SMSDetailsEntered() Then Throw New ApplicationException("SMS Account Information has not been entered in the Options form.")
        If Not smsSender.CheckInternet Then Throw New ApplicationException("Unable to connect to the SMS Service Provider." & vbCrLf & _
                                                                      "Please check your internet connection is active and double check that the SMS Account details (inc username and password) are correctly entered.")
        ' A reminder already marked sent is skipped unless the view's override is on.
        If _view.SelectedRow("AppointmentSMSReminderSent") AndAlso Not _view.SendSMSOverride Then Return False

        ' The stored number comes first, and the view is asked for one only when the database has
        ' none.
        Dim MobileNumber As String = smsSender.GetMobilePhone(_view.SelectedRow("ClientGUID"))
        If MobileNumber = String.Empty Then
            MobileNumber = _view.GetMobileNumber
            If MobileNumber = String.Empty Then Throw New ApplicationException(String.Format("There is no Mobile Number in the database for Client {0}.", _view.SelectedRow("ClientFirstLastName")))
        End If
        ' This must be set before GetTemplate, which looks up the practitioner through
        ' PractitionerID.
        PractitionerID = _view.SelectedRow("UserID")

        If GetTemplate(ReminderType.SMS) = False Then
            Return False
        End If

        smsSender.MessageBody = Message
        Dim tf As New MessageTransformer
        ' Merges the appointment details into the template text and overwrites Message, so each
        ' send reloads the template through GetTemplate instead of reusing merged text.
        Message = tf.ProcessReminderMessage(Message, _view.SelectedRow("AppointmentGUID"), _view.UserName, _view.MPS.DefaultDateFormat)

        Dim smsMsgID As String = ""

        Select Case _view.SMSHelper.Provider
            Case ApplicationEnums.SMSProvider.SMSGlobal
                If _view.SMSHelper.ReplyOption <> SMS.ReplyOptionType.Email Then
                    smsMsgID = smsSender.SendMessage(Message, MobileNumber, _view.SMSHeader, _view.SelectedRow("ClientGUID"), _view.SelectedRow("AppointmentGUID"), False, _view.SMSHelper.ReplyOption)
                Else
                    ' Send Email2SMS
                    Dim leamail As New uEmail(MPS)
                    Dim email As String = String.Format("{0}@email.smsglobal.com", MobileNumber)
                    ' configure the email
                    leamail.MessageBody = Message
                    leamail.SMTPConfirmationSubjectLine = MessageSubject
                    leamail.SMTPSendFromAddress = _view.SendFromEmailAddress
                    leamail.SMTPServer = _view.SMTPHostIDAddress
                    leamail.Sendername = _view.UserName
                    Dim ListEmail As New List(Of String)
                    ListEmail.Add(email)

                    If leamail.SendEmailEx(ListEmail, Message, uEmail.EmailMessageType.Confirmation, Nothing, False, True, "") = False Then
                        ' The ERR prefix makes the check below throw, while the OK marker lets the
                        ' send count as successful.
                        smsMsgID = "ERR"
                    Else
                        smsMsgID = "EMAIL2SMS_OK"
                        smsSender.MessageBody = Message
                        ' This path bypasses SendMessage, so the contact history entry is written
                        ' here instead.
                        smsSender.AddToContactHistory(_view.SelectedRow("ClientGUID"), _view.SelectedRow("AppointmentGUID"), MobileNumber, False)
                    End If
                End If

            Case ApplicationEnums.SMSProvider.SMSCentral
                smsMsgID = smsSender.SendMessage(Message, MobileNumber, _view.SMSHeader, _view.SelectedRow("ClientGUID"), _view.SelectedRow("AppointmentGUID"), False, _view.SMSHelper.ReplyOption)

            Case ApplicationEnums.SMSProvider.MessageMedia
                smsMsgID = smsSender.SendMessage(Message, MobileNumber, _view.SMSHeader, _view.SelectedRow("ClientGUID"), _view.SelectedRow("AppointmentGUID"), False, _view.SMSHelper.ReplyOption)

        End Select

        ' Any ID that does not start with ERR counts as success. For example, "ERR: invalid
        ' number" raises an error carrying that text, while "EMAIL2SMS_OK" marks the reminder
        ' sent.
        If Not Left(smsMsgID, 3) = "ERR" Then
            UpdateAppointmentReminderInfo(ReminderType.SMS)
            Return True
        Else
            Throw New ApplicationException(String.Format("Error sending Reminder to {0}. Error Message Details follow." + vbCrLf + vbCrLf + "{1}", _view.SelectedRow("ClientFirstLastName"), smsMsgID))
        End If


    End Function
    ''' <summary>
    ''' Unlike the SMS path, a failed send returns False instead of throwing, though a missing
    ''' connection or email address still throws.
    ''' </summary>
    Public Function SendAppointmentEmail(MPS As MPSettings) As Boolean

        Dim emailSender As New uEmail(MPS)
        If Not emailSender.CheckInternet Then Throw New ApplicationException("Internet Connection not detected")
        If _view.SelectedRow("AppointmentEmailReminderSent") AndAlso Not _view.SendEmailOverride Then Return False

        Dim clientEmailAddress As String = emailSender.GetEmailAddress(_view.SelectedRow("ClientGUID"))
        If clientEmailAddress = String.Empty Then
            clientEmailAddress = _view.GetEmailAddress
            If clientEmailAddress = String.Empty Then Throw New ApplicationException(String.Format("There is no Email Address in the database for Client {0}.", _view.SelectedRow("ClientFirstLastName")))
        End If
        ' This must be set before GetTemplate, which looks up the practitioner through
        ' PractitionerID.
        PractitionerID = _view.SelectedRow("UserID")

        If GetTemplate(ReminderType.EMail) = False Then
            Return False
        End If

        ' configure email
        emailSender.MessageBody = Message
        emailSender.SMTPConfirmationSubjectLine = MessageSubject
        emailSender.SMTPSendFromAddress = _view.SendFromEmailAddress
        emailSender.SMTPServer = _view.SMTPHostIDAddress
        emailSender.Sendername = _view.UserName
        Dim tf As New MessageTransformer
        ' The merge runs after the sender properties are set, and this merged text is what
        ' SendEmailEx receives.
        Message = tf.ProcessReminderMessage(Message, _view.SelectedRow("AppointmentGUID"), _view.UserName, _view.MPS.DefaultDateFormat)

        ' send email
        Dim EmailList As New List(Of String)
        EmailList.Add(clientEmailAddress)
        If emailSender.SendEmailEx(EmailList, Message, uEmail.EmailMessageType.Confirmation, Nothing, False, False, "") Then
            UpdateAppointmentReminderInfo(ReminderType.EMail)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reloads the appointment's reminder record by AppointmentGUID in a unit of its own, sets the
    ''' flag for the given type and commits straight away; any other type changes nothing. The
    ''' AppointmentReminder property still holds the object after its unit is disposed.
    ''' </summary>
    Private Sub UpdateAppointmentReminderInfo(TypeOfReminder As ReminderType)
        _uowApptReminder = New UnitOfWork(XpoDefault.DataLayer)
        AppointmentReminder = _uowApptReminder.GetObjectByKey(Of vellaLix.Data.AppointmentReminder)(_view.SelectedRow("AppointmentGUID"))
        Select Case TypeOfReminder
            Case ReminderType.EMail
                AppointmentReminder.AppointmentEmailReminderSent = True
            Case ReminderType.SMS
                AppointmentReminder.AppointmentSMSReminderSent = True
        End Select
        _uowApptReminder.CommitChanges()
        _uowApptReminder.Dispose()
    End Sub
    ''' <summary>
    ''' Uses the practitioner's own template for the type when that ID is set and nonzero, and
    ''' otherwise the first default template whose ContactTypeID matches the enum value. Returns
    ''' False only when no default exists. Sets Message, and MessageSubject for email only.
    ''' PractitionerID must match a stored user.
    ''' </summary>
    Private Function GetTemplate(MessageType As ReminderType) As Boolean
        Dim uow As New UnitOfWork(XpoDefault.DataLayer)
        Dim Practitioner As Users = uow.GetObjectByKey(Of Users)(PractitionerID)
        Dim templateCollection As XPCollection(Of Templates)
        Dim template As Templates = Nothing

        Dim uowT As New UnitOfWork(XpoDefault.DataLayer)
        ' For SMS this gives "ContactTypeID = 3 AND DefaultTemplate = 1".
        Dim CName As CriteriaOperator = CriteriaOperator.Parse(String.Format("ContactTypeID = {0} AND DefaultTemplate = 1", CType(MessageType, Integer)))

        Select Case MessageType
            Case ReminderType.EMail
                If IsDBNull(Practitioner.UserEmailTemplate) OrElse Practitioner.UserEmailTemplate.Equals(0) Then
                    templateCollection = New XPCollection(Of Templates)(uowT, CName)
                    If templateCollection.Count = 0 Then Return False
                    template = templateCollection(0)
                Else
                    Dim Cid As CriteriaOperator = CriteriaOperator.Parse(String.Format("ContactTypeID = {0} AND TemplateID = {1}", CType(MessageType, Integer), Practitioner.UserEmailTemplate))
                    template = uowT.FindObject(Of Templates)(Cid)

                    ' A stale ID, such as 7 when no email template 7 is stored, is reset to 0 and
                    ' committed. The recursive call then takes the default branch, so the
                    ' recursion goes at most one level deep.
                    If IsNothing(template) Then
                        Practitioner.UserEmailTemplate = 0
                        uow.CommitChanges()
                        Return GetTemplate(ReminderType.EMail)
                    End If
                End If
            Case ReminderType.SMS
                If IsDBNull(Practitioner.UserSMSTemplate) OrElse Practitioner.UserSMSTemplate.Equals(0) Then
                    templateCollection = New XPCollection(Of Templates)(uowT, CName)
                    If templateCollection.Count = 0 Then Return False
                    template = templateCollection(0)
                Else
                    Dim Cid As CriteriaOperator = CriteriaOperator.Parse(String.Format("ContactTypeID = {0} AND TemplateID = {1}", CType(MessageType, Integer), Practitioner.UserSMSTemplate))
                    template = uowT.FindObject(Of Templates)(Cid)

                    ' Same reset-and-retry as the email branch, using the SMS template ID.
                    If IsNothing(template) Then
                        Practitioner.UserSMSTemplate = 0
                        uow.CommitChanges()
                        Return GetTemplate(ReminderType.SMS)
                    End If
                End If
        End Select

        ' Every path that reaches this line has set template, because each case that finds none
        ' has already returned.
        Message = template.TemplateText
        If MessageType = ReminderType.EMail Then MessageSubject = template.MessageSubjectLine

        Return True

    End Function

    ''' <summary>
    ''' When no connection is detected, the provider is not queried and Nothing is returned.
    ''' </summary>
    Public Function CheckSMSResultCode(SMSMsgID As String) As SMSResultCode
        Dim smsSender As New uSMS(_view.SMSHelper)
        If smsSender.CheckInternet Then
            Return smsSender.GetMsgResult(SMSMsgID)
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Commits pending edits to the Contacts that GetSMSMessages loaded; if none were loaded, the
    ''' lazily created unit has nothing to save.
    ''' </summary>
    Public Sub UpdateContacts()
        UOWSMS.CommitChanges()

    End Sub
    Public Property Message As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
        End Set
    End Property
    Public Property MessageSubject As String
        Get
            Return _MessageSubject
        End Get
        Set(value As String)
            _MessageSubject = value
        End Set
    End Property

    ''' <summary>
    ''' Created on first read, so GetSMSMessages and UpdateContacts share one unit of work.
    ''' </summary>
    Private Property UOWSMS As UnitOfWork
        Get
            If IsNothing(_uOWSMS) Then _uOWSMS = New UnitOfWork(XpoDefault.DataLayer)
            Return _uOWSMS
        End Get
        Set(value As UnitOfWork)
            _uOWSMS = value
        End Set
    End Property

End Class
