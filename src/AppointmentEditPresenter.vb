' Backs an appointment edit form for a DevExpress scheduler, layered on XtraScheduler's
' AppointmentFormController. Almost every value it edits lives in the appointment's CustomFields.
' Each public property reads and writes the edited copy, and a private Source twin reads and
' writes the original appointment. IsAppointmentChanged compares each pair, and
' ApplyCustomFieldsValues copies the edited side back onto the source. Objects are loaded through
' the shared lparentUOW session, while a few lookups and direct SQL updates open their own
' UnitOfWork on XpoDefault.DataLayer. Reminder flags go through an AppointmentReminder object,
' which the constructor or AddAptReminder must set before those properties are used.
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports DevExpress.XtraScheduler.UI
Imports DevExpress.XtraScheduler
Imports vellaLix.Data

<System.Serializable()> _
Public Class AppointmentEditPresenter
    Inherits AppointmentFormController

    ''' <summary>
    ''' The form-side interface that supplies the scheduler, the appointment, the user ID and the
    ''' selected client, and that receives reminder flags and the invalid-time prompt.
    ''' </summary>
    Private _view As IAppointmentEdit
    ''' <summary>
    ''' Stays Nothing when an existing appointment has no reminder or is not of the Normal type;
    ''' every reminder property below dereferences it without a check.
    ''' </summary>
    Private _AptReminder As AppointmentReminder

    Public Property AptReminder() As AppointmentReminder
        Get
            Return _AptReminder
        End Get
        Set(ByVal value As AppointmentReminder)
            _AptReminder = value
        End Set
    End Property

    ''' <summary>
    ''' The Appointment argument is only read for existing Normal appointments, to pick up their
    ''' stored reminder; for new appointments it is ignored.
    ''' </summary>
    Public Sub New(ByVal view As IAppointmentEdit, ByVal Appointment As Data.Appointments, ByVal parentUOW As UnitOfWork)
        ' The base controller builds EditedAppointmentCopy from view.apt, so the custom-field
        ' properties used below are usable only after this call.
        MyBase.New(view.schedular, view.apt)
        lparentUOW = parentUOW
        _view = view
        ' A new appointment gets explicit defaults so that the later CType reads never meet an
        ' unset field, and so that the first comparison in IsAppointmentChanged has concrete
        ' values.
        If Me.IsNewAppointment Then
            AppointmentCreated = Date.Now
            AppointmentInvoiced = False
            AppointmentCreatedBy = _view.UserID
            AppointmentTypeID = AppointmentType.Normal
            AllDay = _view.apt.AllDay
            AppointmentCancelled = False
            AppointmentConfirmationLetter = False
            AppointmentConfirmationLetterSent = False
            ClientHasArrived = False
            ReminderSent = False
        Else
            ' AppointmentTypeID here reads the edited copy, which for an existing appointment
            ' still holds the stored type.
            If AppointmentTypeID = AppointmentType.Normal Then
                'need to do this otherwise can create two appointment reminders duplicate records
                If Not IsNothing(Appointment.AppointmentReminder) Then
                    If Appointment.AppointmentReminder.Count > 0 Then
                        ' Only the first reminder in the collection is used, even if several
                        ' exist.
                        AptReminder = Appointment.AppointmentReminder(0)
                    End If
                End If
            End If

        End If
    End Sub

#Region " Server Code"
    ''' <summary>
    ''' The XPO session that owns every object the presenter loads (client, items, referrals,
    ''' cancellation reasons, reminders), so objects placed into custom fields all belong to one
    ''' session.
    ''' </summary>
    Private _lparentUOW As UnitOfWork
    Public Property lparentUOW() As UnitOfWork
        Get
            Return _lparentUOW
        End Get
        Set(ByVal value As UnitOfWork)
            _lparentUOW = value
        End Set
    End Property
#End Region


    Public Overrides Function IsAppointmentChanged() As Boolean
        ' Base fields such as times and subject are checked first, and only when they are
        ' unchanged are the custom fields compared.
        If MyBase.IsAppointmentChanged() Then
            Return True
        Else
            'need to check if CustomFields have changed
            If Not IsNothing(SourceItemGUID) Then
                If Not IsNothing(ItemGUID) Then
                    If Not SourceItemGUID.Equals(ItemGUID) Then
                        Return True
                    End If
                Else
                    Return True
                End If
            Else
                If Not IsNothing(ItemGUID) Then
                    Return True
                End If
            End If
            ' Same three-way null check as the item above: a change is reported when exactly one
            ' side is Nothing, or when both are set and Equals fails.
            If Not IsNothing(SourceAppointmentReferralGUID) Then
                If Not IsNothing(AppointmentReferralGUID) Then
                    If Not SourceAppointmentReferralGUID.Equals(AppointmentReferralGUID) Then
                        Return True
                    End If
                Else
                    Return True
                End If
            Else
                If Not IsNothing(AppointmentReferralGUID) Then
                    Return True
                End If
            End If
            ' Example: a source with no client and an edited copy with a client selected falls
            ' through to the inner branch below and returns True.
            If Not IsNothing(SourceClient) Then
                If Not IsNothing(Client) Then
                    If Not SourceClient.Equals(Client) Then
                        Return True
                    End If
                Else
                    Return True
                End If
            Else
                If Not IsNothing(Client) Then
                    Return True
                End If
            End If
            Try
                ' Or rather than OrElse, so every comparison is evaluated and any invalid cast in
                ' a getter surfaces here. RecurrenceInfo is compared by reference, so two distinct
                ' objects count as a change even with identical rules. VB's string equality treats
                ' Nothing and an empty string as equal for the notes. The reminder term uses
                ' AndAlso so a missing reminder is skipped.
                Return (Not SourceRecurrenceInfo Is RecurrenceInfo) Or (Not SourceReminderSent = ReminderSent) Or _
                (Not SourceClientHasArrived = ClientHasArrived) Or (Not Date.Compare(SourceAppointmentCreated, AppointmentCreated) = 0) Or _
                (Not SourceAppointmentCancelled = AppointmentCancelled) Or (Not SourceAppointmentCreatedBy = AppointmentCreatedBy) Or (Not SourceAppointmentConfirmationLetter = AppointmentConfirmationLetter) Or _
                (Not Date.Compare(SourceAppointmentConfirmationLetterDate, AppointmentConfirmationLetterDate) = 0) Or (Not SourceAppointmentConfirmationLetterSent = AppointmentConfirmationLetterSent) Or _
                (Not SourceAppointmentNotes = AppointmentNotes) Or (Not SourceAppointmentTypeID = AppointmentTypeID) Or _
                (Not SourceCancellationReasonGUID = CancellationReasonGUID) Or (Not SourceAppointmentInvoiced = AppointmentInvoiced) Or (Not IsNothing(AptReminder) AndAlso AptReminder.HasChanges())
            Catch ex As Exception
                Throw ex
            End Try
        End If
    End Function

    ''' <summary>
    ''' Copies each edited custom field onto the source appointment. It writes the same fields that
    ''' IsAppointmentChanged compares, except the reminder object and AppointmentInvoiced.
    ''' </summary>
    Protected Overrides Sub ApplyCustomFieldsValues()
        SourceClient = Client
        SourceAppointmentConfirmationLetterSent = AppointmentConfirmationLetterSent
        SourceReminderSent = ReminderSent
        SourceClientHasArrived = ClientHasArrived
        SourceAppointmentCreated = AppointmentCreated
        SourceAppointmentCancelled = AppointmentCancelled
        SourceCancellationReasonGUID = CancellationReasonGUID
        SourceAppointmentCreatedBy = AppointmentCreatedBy
        SourceAppointmentConfirmationLetter = AppointmentConfirmationLetter
        SourceAppointmentConfirmationLetterDate = AppointmentConfirmationLetterDate
        SourceAppointmentNotes = AppointmentNotes
        SourceItemGUID = ItemGUID
        SourceAppointmentTypeID = AppointmentTypeID
        SourceAppointmentReferralGUID = AppointmentReferralGUID
    End Sub

    ''' <summary>
    ''' Loads the client chosen in the view from lparentUOW. It then pushes its reminder preferences
    ''' back into the view and caches the deceased, closed-case and default-consultation values on
    ''' the presenter.
    ''' </summary>
    Public Sub GetClient()
        ' With no client selected nothing is touched, so Client and the cached flags keep their
        ' previous values.
        If Not IsNothing(_view.ClientGUID) AndAlso Not _view.ClientGUID = Guid.Empty Then
            Client = lparentUOW.GetObjectByKey(Of Data.Client)(_view.ClientGUID)
            ' Each flag read falls back to False when the stored value is DBNull.
            If IsDBNull(Client.SMS_Reminder) Then
                _view.SMSReminder = False
            Else
                _view.SMSReminder = Client.SMS_Reminder
            End If
            If IsDBNull(Client.Email_Reminder) Then
                _view.EmailReminder = False
            Else
                _view.EmailReminder = Client.Email_Reminder
            End If
            If IsDBNull(Client.Phone_Reminder) Then
                _view.PhoneReminder = False
            Else
                _view.PhoneReminder = Client.Phone_Reminder
            End If
            If IsDBNull(Client.Deceased) Then
                Deceased = False
            Else
                Deceased = Client.Deceased
            End If
            ' CaseClosed is taken from ClientCustomCheck1.
            If IsDBNull(Client.ClientCustomCheck1) Then
                CaseClosed = False
            Else
                CaseClosed = Client.ClientCustomCheck1
            End If
            ' When no default consultation type is stored, assigning Nothing to a Guid leaves
            ' Guid.Empty.
            If IsDBNull(Client.DefaultConsultationTypeGUID) Then
                DefaultConsultationTypeGUID = Nothing
            Else
                DefaultConsultationTypeGUID = Client.DefaultConsultationTypeGUID
            End If
        End If
    End Sub
    Public Function GetClients() As ICollection(Of UserVisibleClientList)
        Return Data.PermissionsManager.ClientList(False, False, False, True, False)
    End Function
    Public Function GetMeetings() As XPView
        Return PermissionsManager.MeetingList()
    End Function
    ''' <summary>
    ''' Returns Nothing when no client is selected. Otherwise it builds an untyped XPDataView of
    ''' that client's referrals, with the referrer's name in the order chosen by a registry setting.
    ''' </summary>
    Public Function GetReferrals() As XPDataView
        If IsNothing(_view.ClientGUID) OrElse _view.ClientGUID = Guid.Empty Then
            Return Nothing
        Else
            Dim SQLstatement As String
            ' The two statements differ only in how ReferrerFullName is concatenated: last then
            ' first when the setting is True, first then last otherwise. The INNER JOIN keeps only
            ' referrals whose client row exists, and the LEFT JOIN keeps referrals without a
            ' referrer, with a null ReferrerFullName.
            If CType(MPSettings.GetRegistryValue("Boolean", "ClientNameLastFirst", False), Boolean) Then
                SQLstatement = "SELECT TM1.[ReferralGUID], TM1.[ClientGUID], TM1.[ReferralDate], TM1.[ReferralDurationNoOfVisits], " _
                & "TM1.[EAPReferralQtyUsed], TM1.[EAPReferralNumber], TM1.[IsCurrentReferral], TM1.[ReferrerGUID], T2.[FriendlyClientID], " _
                & "T2.[PreferredName], T3.[ReferrerLastName] + ' ' + T3.[ReferrerFirstName] AS ReferrerFullName, T3.ReferrerProviderID " _
                & "FROM (([Referral] TM1 " _
                & "INNER JOIN [Client] T2 ON T2.[ClientGUID] = TM1.[ClientGUID]) " _
                & "LEFT JOIN [Referrers] T3 ON T3.[ReferrerGUID] = TM1.[ReferrerGUID]) " _
                & "WHERE TM1.ClientGUID = '{0}'"

            Else
                SQLstatement = "SELECT TM1.[ReferralGUID], TM1.[ClientGUID], TM1.[ReferralDate], TM1.[ReferralDurationNoOfVisits], " _
                & "TM1.[EAPReferralQtyUsed], TM1.[EAPReferralNumber], TM1.[IsCurrentReferral], TM1.[ReferrerGUID], T2.[FriendlyClientID], " _
                & "T2.[PreferredName], T3.[ReferrerFirstName] + ' ' + T3.[ReferrerLastName] AS ReferrerFullName, T3.ReferrerProviderID " _
                & "FROM (([Referral] TM1 " _
                & "INNER JOIN [Client] T2 ON T2.[ClientGUID] = TM1.[ClientGUID]) " _
                & "LEFT JOIN [Referrers] T3 ON T3.[ReferrerGUID] = TM1.[ReferrerGUID]) " _
                & "WHERE TM1.ClientGUID = '{0}'"
            End If

            Dim dataView As New XPDataView ' create the data view object
            ' The query runs on a fresh UnitOfWork over the default data layer, so it sees only
            ' what is in the database, not unsaved changes held in lparentUOW.
            Dim resultData As SelectedData = New UnitOfWork(XpoDefault.DataLayer).ExecuteQueryWithMetadata(String.Format(SQLstatement, _
                _view.ClientGUID.ToString))
            ' retrieve the metadata from the ResultSet
            For Each row As DevExpress.Xpo.DB.SelectStatementResultRow In resultData.ResultSet(0).Rows
                ' ResultSet(0) holds one metadata row per column. Values(0) is the column name and
                ' Values(2) is the name of a DBColumnType member. Example: a row with
                ' "ReferralDate" and "DateTime" adds a ReferralDate property typed as DateTime.
                dataView.AddProperty(DirectCast(row.Values(0), String), DB.DBColumn.GetType(DirectCast([Enum].Parse(GetType(DB.DBColumnType), _
                DirectCast(row.Values(2), String)), DB.DBColumnType)))
            Next row
            ' ResultSet(1) holds the data rows, which are loaded into the properties declared
            ' above in column order.
            dataView.LoadData(New SelectedData(resultData.ResultSet(1)))
            Return dataView
        End If
    End Function

    Public Function GetCancellationReasons() As XPCollection(Of CancellationReason)
        ' Only reasons whose inactive flag is 0 are listed. They are loaded in lparentUOW so the
        ' chosen reason belongs to the same session as the appointment.
        Return New XPCollection(Of CancellationReason)(lparentUOW, CancellationReason.Fields.CancellationReasonInactive = 0)
    End Function

    Public Function GetPractitioners() As XPView
        Return vwAvailableCalendars.GetList(_view.UserID)
    End Function

    Public Shared Function GetConsultationItems() As XPDataView
        Return vwConsultationItems.GetData()
    End Function

    ''' <summary>
    ''' These three are filled by GetClient and are not stored in custom fields, so they take no
    ''' part in change detection or ApplyCustomFieldsValues.
    ''' </summary>
    Public Property Deceased() As Boolean
    Public Property CaseClosed() As Boolean
    Public Property DefaultConsultationTypeGUID() As Guid
    ' Custom Fields:
    ' You can add any number of custom fields by adding pairs of properties as indicated below
    Public Property AppointmentTypeID() As Integer
        Get
            ' An unset field converts to 0 through CType, while a DBNull value would raise
            ' InvalidCastException; the constructor's defaults avoid both for new appointments.
            Return CType(Me.EditedAppointmentCopy.CustomFields("AppointmentTypeID"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.EditedAppointmentCopy.CustomFields("AppointmentTypeID") = Value
        End Set
    End Property
    ''' <summary>
    ''' Private Source twins like this one read the original appointment and exist only for
    ''' IsAppointmentChanged and ApplyCustomFieldsValues.
    ''' </summary>
    Private Property SourceAppointmentTypeID() As Integer
        Get
            Return CType(Me.SourceAppointment.CustomFields("AppointmentTypeID"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.SourceAppointment.CustomFields("AppointmentTypeID") = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the loaded Client object itself, not its key.
    ''' </summary>
    Public Property Client() As Data.Client
        Get
            If IsNothing(EditedAppointmentCopy.CustomFields("Client")) Then
                Return Nothing
            Else
                Return CType(Me.EditedAppointmentCopy.CustomFields("Client"), Data.Client)
            End If
        End Get
        Set(ByVal Value As Data.Client)
            Me.EditedAppointmentCopy.CustomFields("Client") = Value
        End Set
    End Property
    Private Property SourceClient As Data.Client
        Get
            If IsNothing(SourceAppointment.CustomFields("Client")) Then
                Return Nothing
            Else
                Return CType(Me.SourceAppointment.CustomFields("Client"), Data.Client)
            End If
        End Get
        Set(ByVal value As Data.Client)
            Me.SourceAppointment.CustomFields("Client") = value
        End Set
    End Property

    ''' <summary>
    ''' Despite its name, this field holds a Referral object rather than a Guid.
    ''' </summary>
    Public Property AppointmentReferralGUID() As Data.Referral
        Get
            If EditedAppointmentCopy.CustomFields("AppointmentReferralGUID") Is Nothing Then
                Return Nothing
            Else
                Return CType(Me.EditedAppointmentCopy.CustomFields("AppointmentReferralGUID"), Data.Referral)
            End If
        End Get
        Set(ByVal Value As Data.Referral)
            Me.EditedAppointmentCopy.CustomFields("AppointmentReferralGUID") = Value
        End Set
    End Property
    Private Property SourceAppointmentReferralGUID() As Data.Referral
        Get
            If SourceAppointment.CustomFields("AppointmentReferralGUID") Is Nothing Then
                Return Nothing
            Else
                Return CType(Me.SourceAppointment.CustomFields("AppointmentReferralGUID"), Data.Referral)
            End If
        End Get
        Set(ByVal Value As Data.Referral)
            Me.SourceAppointment.CustomFields("AppointmentReferralGUID") = Value
        End Set
    End Property
    ''' <summary>
    ''' This and the other reminder properties forward straight to AptReminder and throw a
    ''' NullReferenceException if no reminder has been attached.
    ''' </summary>
    Public Property EmailReminder() As Boolean
        Get
            Return AptReminder.AppointmentEmailReminder
        End Get
        Set(ByVal Value As Boolean)
            AptReminder.AppointmentEmailReminder = Value
        End Set
    End Property
    Public Property EmailReminderSent() As Boolean
        Get
            Return AptReminder.AppointmentEmailReminderSent
        End Get
        Set(ByVal Value As Boolean)
            AptReminder.AppointmentEmailReminderSent = Value
        End Set
    End Property
    ''' <summary>
    ''' Loads an item by key in lparentUOW, so it can be placed into ItemGUID alongside the other
    ''' session objects.
    ''' </summary>
    Public Function GetItem(ByVal itemGuid As Guid) As Data.Items
        Return lparentUOW.GetObjectByKey(Of Data.Items)(itemGuid)
    End Function

    Public Property PhoneReminder() As Boolean
        Get
            Return AptReminder.AppointmentPhoneReminder
        End Get
        Set(ByVal Value As Boolean)
            AptReminder.AppointmentPhoneReminder = Value
        End Set
    End Property

    Public Property PhoneReminderSent() As Boolean
        Get
            Return AptReminder.AppointmentPhoneReminderSent
        End Get
        Set(ByVal Value As Boolean)
            AptReminder.AppointmentPhoneReminderSent = Value
        End Set
    End Property

    ''' <summary>
    ''' Boolean custom fields convert an unset value to False through CType.
    ''' </summary>
    Public Property AppointmentConfirmationLetter() As Boolean
        Get
            Return CType(Me.EditedAppointmentCopy.CustomFields("AppointmentConfirmationLetter"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.EditedAppointmentCopy.CustomFields("AppointmentConfirmationLetter") = Value
        End Set
    End Property
    Private Property SourceAppointmentConfirmationLetter() As Boolean
        Get
            Return CType(Me.SourceAppointment.CustomFields("AppointmentConfirmationLetter"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.SourceAppointment.CustomFields("AppointmentConfirmationLetter") = Value
        End Set
    End Property

    Public Property SMSReminder() As Boolean
        Get
            Return AptReminder.AppointmentSMSReminder
        End Get
        Set(ByVal Value As Boolean)
            AptReminder.AppointmentSMSReminder = Value
        End Set
    End Property
    Public Property SMSReminderSent() As Boolean
        Get
            Return AptReminder.AppointmentSMSReminderSent
        End Get
        Set(ByVal Value As Boolean)
            AptReminder.AppointmentSMSReminderSent = Value
        End Set
    End Property

    Public Property AppointmentConfirmationLetterSent() As Boolean
        Get
            Return CType(Me.EditedAppointmentCopy.CustomFields("AppointmentConfirmationLetterSent"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.EditedAppointmentCopy.CustomFields("AppointmentConfirmationLetterSent") = Value
        End Set
    End Property
    Private Property SourceAppointmentConfirmationLetterSent() As Boolean
        Get
            Return CType(Me.SourceAppointment.CustomFields("AppointmentConfirmationLetterSent"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.SourceAppointment.CustomFields("AppointmentConfirmationLetterSent") = Value
        End Set
    End Property

    Public Property AppointmentConfirmationLetterDate() As Date
        Get
            ' DBNull, and likewise an unset field, both come back as Nothing, which for a Date is
            ' Date.MinValue. Both sides therefore compare equal in IsAppointmentChanged when
            ' neither has a date.
            If Not IsDBNull(Me.EditedAppointmentCopy.CustomFields("AppointmentConfirmationLetterDate")) Then
                Return CType(Me.EditedAppointmentCopy.CustomFields("AppointmentConfirmationLetterDate"), Date)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As Date)
            Me.EditedAppointmentCopy.CustomFields("AppointmentConfirmationLetterDate") = Value
        End Set
    End Property
    Private Property SourceAppointmentConfirmationLetterDate() As Date
        Get
            If Not IsDBNull(Me.SourceAppointment.CustomFields("AppointmentConfirmationLetterDate")) Then
                Return CType(Me.SourceAppointment.CustomFields("AppointmentConfirmationLetterDate"), Date)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As Date)
            Me.SourceAppointment.CustomFields("AppointmentConfirmationLetterDate") = Value
        End Set
    End Property

    Public Property AppointmentCreated() As Date
        Get
            Return CType(Me.EditedAppointmentCopy.CustomFields("AppointmentCreated"), Date)
        End Get
        Set(ByVal Value As Date)
            Me.EditedAppointmentCopy.CustomFields("AppointmentCreated") = Value
        End Set
    End Property
    Private Property SourceAppointmentCreated() As Date
        Get
            Return CType(Me.SourceAppointment.CustomFields("AppointmentCreated"), Date)
        End Get
        Set(ByVal Value As Date)
            Me.SourceAppointment.CustomFields("AppointmentCreated") = Value
        End Set
    End Property

    Public Property AppointmentCreatedBy() As Integer
        Get
            Return CType(Me.EditedAppointmentCopy.CustomFields("AppointmentCreatedBy"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.EditedAppointmentCopy.CustomFields("AppointmentCreatedBy") = Value
        End Set
    End Property
    Private Property SourceAppointmentCreatedBy() As Integer
        Get
            Return CType(Me.SourceAppointment.CustomFields("AppointmentCreatedBy"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.SourceAppointment.CustomFields("AppointmentCreatedBy") = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing, DBNull and Guid.Empty are all read back as Guid.Empty, because Nothing converts to
    ''' the empty Guid.
    ''' </summary>
    Public Property CancellationReasonGUID() As Guid
        Get
            If Me.EditedAppointmentCopy.CustomFields("CancellationReasonGUID") IsNot Nothing AndAlso Not _
                IsDBNull(Me.EditedAppointmentCopy.CustomFields("CancellationReasonGUID")) Then
                If Not Guid.Empty.Equals(Me.EditedAppointmentCopy.CustomFields("CancellationReasonGUID")) Then
                    Return CType(Me.EditedAppointmentCopy.CustomFields("CancellationReasonGUID"), Guid)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As Guid)
            ' Writing Guid.Empty clears the field to Nothing, so "no reason" is stored one way
            ' only.
            If Guid.Empty.Equals(Value) Then
                Me.EditedAppointmentCopy.CustomFields("CancellationReasonGUID") = Nothing
            Else
                Me.EditedAppointmentCopy.CustomFields("CancellationReasonGUID") = Value
            End If
        End Set
    End Property
    Private Property SourceCancellationReasonGUID() As Guid
        Get
            ' The Nothing check used on the edited side is absent here. It still ends the same
            ' way, because an unset field passes both tests and CType(Nothing, Guid) is
            ' Guid.Empty.
            If Not IsDBNull(Me.SourceAppointment.CustomFields("CancellationReasonGUID")) Then
                If Not Guid.Empty.Equals(Me.SourceAppointment.CustomFields("CancellationReasonGUID")) Then
                    Return CType(Me.SourceAppointment.CustomFields("CancellationReasonGUID"), Guid)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As Guid)
            If Guid.Empty.Equals(Value) Then
                Me.SourceAppointment.CustomFields("CancellationReasonGUID") = Nothing
            Else
                Me.SourceAppointment.CustomFields("CancellationReasonGUID") = Value
            End If
        End Set
    End Property

    Public Property ReminderSent() As Boolean
        Get
            Return CType(Me.EditedAppointmentCopy.CustomFields("ReminderSent"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.EditedAppointmentCopy.CustomFields("ReminderSent") = Value
        End Set
    End Property
    Private Property SourceReminderSent() As Boolean
        Get
            Return CType(Me.SourceAppointment.CustomFields("ReminderSent"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.SourceAppointment.CustomFields("ReminderSent") = Value
        End Set
    End Property

    Public Property ClientHasArrived() As Boolean
        Get
            Return CType(Me.EditedAppointmentCopy.CustomFields("ClientHasArrived"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.EditedAppointmentCopy.CustomFields("ClientHasArrived") = Value
        End Set
    End Property
    Private Property SourceClientHasArrived() As Boolean
        Get
            Return CType(Me.SourceAppointment.CustomFields("ClientHasArrived"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.SourceAppointment.CustomFields("ClientHasArrived") = Value
        End Set
    End Property

    Public Property AppointmentCancelled() As Boolean
        Get
            Return CType(Me.EditedAppointmentCopy.CustomFields("AppointmentCancelled"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.EditedAppointmentCopy.CustomFields("AppointmentCancelled") = Value
        End Set
    End Property
    Private Property SourceAppointmentCancelled() As Boolean
        Get
            Return CType(Me.SourceAppointment.CustomFields("AppointmentCancelled"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.SourceAppointment.CustomFields("AppointmentCancelled") = Value
        End Set
    End Property

    Public Property AppointmentNotes() As String
        Get
            ' DBNull becomes Nothing; VB string comparison then treats it like an empty string.
            If Not IsDBNull(Me.EditedAppointmentCopy.CustomFields("AppointmentNotes")) Then
                Return CType(Me.EditedAppointmentCopy.CustomFields("AppointmentNotes"), String)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As String)
            Me.EditedAppointmentCopy.CustomFields("AppointmentNotes") = Value
        End Set
    End Property
    Private Property SourceAppointmentNotes() As String
        Get
            If Not IsDBNull(Me.SourceAppointment.CustomFields("AppointmentNotes")) Then
                Return CType(Me.SourceAppointment.CustomFields("AppointmentNotes"), String)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As String)
            Me.SourceAppointment.CustomFields("AppointmentNotes") = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds a Data.Items object, as stored by the form from GetItem, rather than a Guid.
    ''' </summary>
    Public Property ItemGUID() As Data.Items
        Get
            If Me.EditedAppointmentCopy.CustomFields("ItemGUID") IsNot Nothing AndAlso Not _
                IsDBNull(Me.EditedAppointmentCopy.CustomFields("ItemGUID")) AndAlso Not _
                Guid.Empty.Equals(Me.EditedAppointmentCopy.CustomFields("ItemGUID")) Then
                Return CType(Me.EditedAppointmentCopy.CustomFields("ItemGUID"), Data.Items)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As Data.Items)
            If Guid.Empty.Equals(Value) Then
                Me.EditedAppointmentCopy.CustomFields("ItemGUID") = Nothing
            Else
                Me.EditedAppointmentCopy.CustomFields("ItemGUID") = Value
            End If
        End Set
    End Property
    Private Property SourceItemGUID() As Data.Items
        Get
            If Me.SourceAppointment.CustomFields("ItemGUID") IsNot Nothing AndAlso Not _
                IsDBNull(Me.SourceAppointment.CustomFields("ItemGUID")) AndAlso Not _
                Guid.Empty.Equals(Me.SourceAppointment.CustomFields("ItemGUID")) Then
                Return CType(Me.SourceAppointment.CustomFields("ItemGUID"), Data.Items)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As Data.Items)
            If Guid.Empty.Equals(Value) Then
                Me.SourceAppointment.CustomFields("ItemGUID") = Nothing
            Else
                Me.SourceAppointment.CustomFields("ItemGUID") = Value
            End If
        End Set
    End Property

    Public Property AppointmentInvoiced() As Boolean
        Get
            Return CType(Me.EditedAppointmentCopy.CustomFields("AppointmentInvoiced"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.EditedAppointmentCopy.CustomFields("AppointmentInvoiced") = Value
        End Set
    End Property
    Private Property SourceAppointmentInvoiced() As Boolean
        Get
            Return CType(Me.SourceAppointment.CustomFields("AppointmentInvoiced"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.SourceAppointment.CustomFields("AppointmentInvoiced") = Value
        End Set
    End Property
    ''' <summary>
    ''' Exposes the original appointment's description directly, outside the custom-field pairs.
    ''' </summary>
    Public Property SourceDescription() As String
        Get
            Return SourceAppointment.Description
        End Get
        Set(ByVal Value As String)
            SourceAppointment.Description = Value
        End Set
    End Property
    ''' <summary>
    ''' This and RecurrenceInfo below feed the reference comparison in IsAppointmentChanged.
    ''' </summary>
    Public ReadOnly Property SourceRecurrenceInfo() As IRecurrenceInfo
        Get
            Return SourceAppointment.RecurrenceInfo
        End Get
    End Property
    Public ReadOnly Property RecurrenceInfo() As IRecurrenceInfo
        Get
            Return EditedAppointmentCopy.RecurrenceInfo
        End Get
    End Property

    ''' <summary>
    ''' CanEditAppt exists only as a read-only value on both sides; nothing here writes it.
    ''' </summary>
    Public ReadOnly Property SourceCanEditAppt() As Boolean
        Get
            Return CType(Me.SourceAppointment.CustomFields("CanEditAppt"), Boolean)
        End Get
    End Property
    Public ReadOnly Property CanEditAppt() As Boolean
        Get
            Return CType(Me.EditedAppointmentCopy.CustomFields("CanEditAppt"), Boolean)
        End Get
    End Property

    ''' <summary>
    ''' Marks one referral of the view's client as current and clears the flag on the rest. The
    ''' argument must not be Nothing.
    ''' </summary>
    Public Sub UpdateCurrentReferral(ByVal selectedReferralGUID As Data.Referral)
        ' The client is taken from the view, not from the Client property, so the two must match
        ' for the selection to apply.
        Dim referrals As New XPCollection(Of Referral)(lparentUOW, Referral.Fields.Client = _view.ClientGUID)
        For Each referralItem As Referral In referrals
            ' Referrals are matched by key. Example: with referrals A (current) and B, selecting B
            ' sets B to True and A to False; if the selected referral belongs to another client,
            ' every referral ends up not current.
            If referralItem.ReferralGUID = selectedReferralGUID.ReferralGUID Then
                referralItem.IsCurrentReferral = True
            Else
                ' Only referrals that are currently flagged are reassigned, so the others are left
                ' untouched.
                If referralItem.IsCurrentReferral Then
                    referralItem.IsCurrentReferral = False
                End If
            End If
        Next
        ' Save on a UnitOfWork only schedules the objects; they are written when lparentUOW
        ' commits.
        lparentUOW.Save(referrals)
    End Sub

    ''' <summary>
    ''' Checks the edited Start and End against the practitioner's other appointments that day,
    ''' merged into continuous blocks. If no block passes the validator, the view decides whether to
    ''' go on anyway.
    ''' </summary>
    Public Function IsAppointmentTimeValid() As Boolean
        Dim validAppointmentTime As Boolean = False
        ' // You can specify different checks
        Dim resId As Integer = CType(MyBase.ResourceId, Integer)
        ' The search window is the whole calendar day of Start, from midnight to the following
        ' midnight.
        Dim timeRangeStart As Date = Start.Date
        Dim dateTimeRangeEnd As Date = DateAdd(DateInterval.Day, 1, Start.Date)

        Dim validTime As Integer = 0
        Dim mergedAppointments As New ArrayList()
        For Each scheduledAppointment As Appointment In _view.practitionerSchedule.GetAppointments(timeRangeStart, dateTimeRangeEnd, True)
            If scheduledAppointment.ResourceId.Equals(resId) Then
                Dim needAddAppointmentToArray As Boolean = False
                ' A scheduled appointment joins an existing block when the block starts strictly
                ' before it and ends at or after its start. Example: 9:00–10:00 then 10:00–11:00
                ' gives a single block 9:00–11:00, while two appointments with the same start form
                ' two blocks.
                For i As Integer = 0 To (mergedAppointments.Count - 1)
                    If Date.Compare(CType(mergedAppointments(i), Appointment).Start, scheduledAppointment.Start) < 0 _
                    AndAlso Date.Compare(CType(mergedAppointments(i), Appointment).End, scheduledAppointment.Start) >= 0 Then
                        ' The end of the block is only ever extended, never shortened, when an
                        ' overlapping appointment finishes later.
                        If CType(mergedAppointments(i), Appointment).End < scheduledAppointment.End Then CType(mergedAppointments(i), Appointment).End = scheduledAppointment.End
                        needAddAppointmentToArray = True
                    End If
                Next i
                If Not needAddAppointmentToArray Then
                    ' Blocks are copies, so stretching their End leaves the scheduler's own
                    ' appointments unchanged.
                    mergedAppointments.Add(scheduledAppointment.Copy())
                End If
            End If
        Next scheduledAppointment

        For j As Integer = 0 To (mergedAppointments.Count - 1)
            ' The first block that passes AppointmentTimeValidator is enough, so validTime never
            ' exceeds 1.
            If AppointmentTimeValidator.IsAppointmentTimeValid(Start, [End], CType(mergedAppointments(j), Appointment) _
            .Start, CType(mergedAppointments(j), Appointment).[End]) Then
                validTime += 1
                Exit For
            End If
        Next j

        ' With no blocks at all, for example an empty day, validTime stays 0 and the user is
        ' asked.
        If validTime = 0 Then
            validAppointmentTime = _view.ContinueWithInvalidTime()
        Else
            mergedAppointments.Clear()
            validAppointmentTime = True
        End If
        Return validAppointmentTime
    End Function

    ''' <summary>
    ''' Points the attached reminder at the appointment loaded by key in lparentUOW; it does nothing
    ''' when no reminder is attached.
    ''' </summary>
    Public Sub SetAppointmentReminderGUID(ByVal appointmentGUID As Guid)
        If Not IsNothing(AptReminder) Then
            AptReminder.Appointment = lparentUOW.GetObjectByKey(Of Data.Appointments)(appointmentGUID)
        End If
    End Sub

    ''' <summary>
    ''' Moves the online booking of one appointment from the old status to the new one.
    ''' </summary>
    Public Sub UpdateOnlineBooking(ByVal appointmentGUID As Guid, ByVal oldOnlineStatus As Integer, ByVal newOnlineStatus As Integer)
        Dim tuow As New UnitOfWork(XpoDefault.DataLayer)
        ' Runs immediately through its own UnitOfWork, outside lparentUOW. The condition on the
        ' old status means a booking already in another status is left alone.
        tuow.ExecuteNonQuery(String.Format("UPDATE OnlineBooking SET OnlineBookingStatusID = '{0}' WHERE AppointmentGUID = '{1}' " _
            & "AND OnlineBookingStatusID = '{2}'", newOnlineStatus, appointmentGUID, oldOnlineStatus))
    End Sub

    ''' <summary>
    ''' Returns the user from the first ClientAccess row flagged as primary for the client, or
    ''' Nothing when there is none. If several rows are flagged, whichever the collection yields
    ''' first wins.
    ''' </summary>
    Public Function GetPrimaryPractitioner(ByVal ClientGUID As Guid) As Data.Users
        Dim pPractitioner As New XPCollection(Of ClientAccess)(lparentUOW, ClientAccess.Fields.Client = _
            ClientGUID And ClientAccess.Fields.PrimaryPractitioner = 1)
        If pPractitioner.Count = 0 Then
            Return Nothing
        Else
            Return pPractitioner(0).User
        End If
    End Function


    ''' <summary>
    ''' Returns "0" when there is no client or no count. Otherwise the count object is converted to
    ''' a string on return, e.g. 5 becomes "5".
    ''' </summary>
    Public Function GetAppointmentsThisYear() As String
        If IsNothing(Client) Then
            Return "0"
        Else
            Dim appointmentsThisYear As Object = Client.AppointmentsAttendedThisYear
            If IsNothing(appointmentsThisYear) Then
                Return "0"
            Else
                Return appointmentsThisYear
            End If
        End If
    End Function
    ''' <summary>
    ''' Requires Client to be set. The row is written only when the GUID differs, and it is written
    ''' directly through a separate UnitOfWork, so neither the loaded Client object nor the
    ''' DefaultConsultationTypeGUID property change here.
    ''' </summary>
    Public Sub SetDefaultConsultationType(ByVal itemGUID As Guid)
        If Client.DefaultConsultationTypeGUID <> itemGUID Then
            Dim tuow As New UnitOfWork(XpoDefault.DataLayer)
            tuow.ExecuteNonQuery(String.Format("UPDATE Client SET DefaultConsultationTypeGUID = '{0}' WHERE ClientGUID = '{1}'", _
                itemGUID, Client.ClientGUID))
        End If
    End Sub
    ''' <summary>
    ''' Creates a reminder in lparentUOW and adds it to the appointment's reminder collection.
    ''' </summary>
    Public Sub AddAptReminder(ByVal Appointment As Data.Appointments)
        Appointment.AppointmentReminder.Add(New AppointmentReminder(lparentUOW))
        ' Index 0 is the new reminder only when the collection was empty. If one already existed,
        ' AptReminder points to that older reminder and the new one stays in the collection.
        AptReminder = Appointment.AppointmentReminder(0)
    End Sub

End Class
