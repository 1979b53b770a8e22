' Loads the appointment-book data (practitioners, notes, tasks, SMS replies, secure-message files,
' statuses, consult colours, waiting list, users and appointments) through XPO and hands each
' result to the IAppointmentBook view, then writes the view's edits back. Most lists get their own
' UnitOfWork field. A Get* call replaces that unit and its collection, and the matching Update* or
' Delete* commits that unit and then calls the Get* again. Init must run after construction, and
' it needs the view's MPS, UserID and SelectedDate to be ready. The class also builds
' appointment-change e-mails, recounts referral usage with raw SQL, links and converts quotes in
' GeneralLedger, and caches outstanding balances on first use.
Imports System.Text
Imports vellaLix.Data
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraScheduler
Imports MPLicense
Imports System.ComponentModel

<Serializable()> _
Public Class AppointmentBookPresenter
    Inherits Object

    ''' <summary>
    ''' The rows are turned into a dictionary keyed by ClientGUID in LoadOutstandingBalance, so a
    ''' client that has no row here counts as having no outstanding balance.
    ''' </summary>
    Const STR_OutstandingBalanceQuery As String = "SELECT * FROM vwOutstandingBalance"
    ''' <summary>
    ''' Every Get* writes into this view, and the presenter reads UserID, SelectedDate, OldInterval,
    ''' AppointmentGUID and MPS from it.
    ''' </summary>
    Private _view As IAppointmentBook
    Private _practitionerListView As XPView
    Private _appointmentsList As XPCollection(Of Appointments)
    Private _userList As XPCollection(Of Users)
    Private _notesList As XPCollection(Of Notes)
    Private _taskList As XPCollection(Of Task)
    ''' <summary>
    ''' These are Task objects held in their own unit of work, separate from _taskList, so
    ''' committing SMS replies does not commit task edits and the reverse is also true.
    ''' </summary>
    Private _incomingSMSList As XPCollection(Of Task)
    Private _incomingSecureMessageList As List(Of SecureMessageDetails)
    Private _onlineBookingList As XPCollection(Of OnlineBooking)
    ''' <summary>
    ''' Each of these units is replaced on every reload without being committed. Edits made through
    ''' a view list must be committed by the matching Update* before the next Get* runs, or they
    ''' never reach the database.
    ''' </summary>
    Private _uowNotes As UnitOfWork
    Private _uowTasks As UnitOfWork
    Private _uowIncomingSMS As UnitOfWork
    Private _uowOnlineBookings As UnitOfWork
    ''' <summary>
    ''' Stays Nothing until LoadOutstandingBalance first runs with the setting on, and is rebuilt
    ''' only when that method is called again.
    ''' </summary>
    Private _outstandingBalance As Dictionary(Of Guid, vwOutstandingBalance)

    ''' <summary>
    ''' Re-entrancy guard for GetAppointments. DeleteTask and UpdateTasks also call GetAppointments.
    ''' </summary>
    Private GetAppointmentsIsRunning As Boolean
    Private _debug As Boolean

    ''' <summary>
    ''' Holds the last value found by GetAppointmentGLGuid. ConvertQuoteToInvoice reads it straight
    ''' after setting it.
    ''' </summary>
    Private _appointmentGLGUID As Guid
    Private _uowWaitingList As UnitOfWork
    ''' <summary>
    ''' Created on demand by the UowAppts getter. GetAppointments sets it back to Nothing so that
    ''' the next access starts a new unit.
    ''' </summary>
    Private _uowAppts As UOWBPA
    Private _ClientList As ICollection(Of UserVisibleClientList)

    ''' <summary>
    ''' Send_Email_On_AppointmentChange uses this value to choose the subject line and the first
    ''' sentence of the body.
    ''' </summary>
    Public Enum AppointmentChangeType As Integer
        Inserted = 0
        Edited = 1
        Deleted = 2
        Cancelled = 3
    End Enum

    ''' <summary>
    ''' Returns a pipe-separated "status|title|message" string. Each practitioner passed in gets the
    ''' mail only if they opted in, have a non-blank address and are not the user who made the
    ''' change (SentViaUserID). Practitioner is dereferenced without a Nothing check, so it must be
    ''' supplied; PreviousPractitioner may be Nothing.
    ''' </summary>
    Public Function Send_Email_On_AppointmentChange(MPS As MPSettings, _
                                                    Type As AppointmentChangeType, _
                                                    Practitioner As Users, _
                                                    StartedOn As String, _
                                                    EndedOn As String, _
                                                    ClientName As String, _
                                                    Location As String, _
                                                    SentViaUserName As String, _
                                                    SentViaUserID As Integer, _
                                                    PreviousPractitioner As Users) As String

        ' The two lists are filled together, so the same index holds the same person's address and
        ' name, and the greeting reads its names from sendToRx.
        Dim SendTo As New List(Of String)
        Dim sendToRx As New List(Of String)

        If Practitioner.SendEmailOnAppointmentChanges = True AndAlso Trim(Practitioner.UserEmailAddress) <> "" Then
            If Not IsPractitionerSameAsUser(Practitioner, SentViaUserID) Then
                SendTo.Add(Practitioner.UserEmailAddress)
                sendToRx.Add(Practitioner.UserFirstLastName)
            End If
        End If

        If (Not PreviousPractitioner Is Nothing AndAlso PreviousPractitioner.SendEmailOnAppointmentChanges = True AndAlso Trim(PreviousPractitioner.UserEmailAddress) <> "") Then
            If Not IsPractitionerSameAsUser(PreviousPractitioner, SentViaUserID) Then
                SendTo.Add(PreviousPractitioner.UserEmailAddress)
                sendToRx.Add(PreviousPractitioner.UserFirstLastName)
            End If
        End If

        ' This happens when both practitioners were filtered out, for example when the changing
        ' user is the only practitioner involved.
        If SendTo.Count = 0 Then
            Send_Email_On_AppointmentChange = "not sent|Appoinment Update|E-Mail notifications were not sent because there was no e-mail address provided."
        Else

            Dim Txt As New StringBuilder
            Dim Subject As New StringBuilder

            ' At most two recipients can be added, so the Else branch always has exactly two
            ' names, for example "Dear A and B,".
            If sendToRx.Count = 1 Then
                Txt.Append("Dear " & sendToRx.Item(0) & "," & vbCrLf & vbCrLf)
            Else
                Txt.Append("Dear " & sendToRx.Item(0) & " and " & sendToRx.Item(1) & "," & vbCrLf & vbCrLf)
            End If

            ' Each subject reads "<kind> Appointment - <client> on <start>", because the format
            ' puts ClientName at {1} before StartedOn at {0}. For Edited, a non-Nothing
            ' PreviousPractitioner switches the body to a transfer notice naming both
            ' practitioners.
            Select Case Type
                Case AppointmentChangeType.Inserted
                    Subject.Append(String.Format("New Appointment - {1} on {0}", StartedOn, ClientName))
                    Txt.Append(String.Format("A NEW appointment has been created for your client:" & vbCrLf & vbCrLf & "{0}.", ClientName))
                Case AppointmentChangeType.Edited
                    Subject.Append(String.Format("Modified Appointment - {1} on {0}", StartedOn, ClientName))
                    If PreviousPractitioner Is Nothing Then
                        Txt.Append(String.Format("Your appointment with {0} has been ALTERED." & vbCrLf, ClientName))
                    Else
                        Txt.Append(String.Format("This appointment has been transferred from   {0}   to   {1}." & vbCrLf, PreviousPractitioner.UserFirstLastName, Practitioner.UserFirstLastName))
                    End If
                Case AppointmentChangeType.Deleted
                    Subject.Append(String.Format("Deleted Appointment - {1} on {0}", StartedOn, ClientName))
                    Txt.Append(String.Format("Your appointment with {0} has been DELETED." & vbCrLf, ClientName))
                Case AppointmentChangeType.Cancelled
                    Subject.Append(String.Format("Cancelled Appointment - {1} on {0}", StartedOn, ClientName))
                    Txt.Append(String.Format("Your appointment with {0} has been CANCELLED." & vbCrLf, ClientName))
            End Select

            ' After the change sentence the body has two blank lines, a details block with the
            ' caller's pre-formatted StartedOn, EndedOn and Location inserted verbatim, the sender
            ' line, and then the opt-out notes.
            Txt.Append(String.Format("{0}{0}", vbCrLf))
            Txt.Append(String.Format("Appointment Details:{0}", vbCrLf))
            Txt.Append(String.Format("{0}", vbCrLf))
            Txt.Append(String.Format("     When: {0} to {1}" & vbCrLf, StartedOn, EndedOn))
            Txt.Append(String.Format("     Where: {0}" & vbCrLf, Location))
            Txt.Append(String.Format("{0}{0}", vbCrLf)) ' added blank line here
            Txt.Append(String.Format("Sent via vellaLix - Triggered by User {0}", SentViaUserName))
            Txt.Append(String.Format("{0}{0}{0}", vbCrLf))
            Txt.Append(String.Format("Notes:" & vbCrLf, Practitioner.UserFirstLastName))
            Txt.Append(String.Format("You are receiving this message because you enabled notifications on appointment changes to be sent to your e-mail address.{0}", vbCrLf))
            Txt.Append(String.Format("You can disable e-mail notifications on appointment changes in the Option under User Administration. On the User Details tab, uncheck <Allow e-mail notification on Appointment changes>.{0}", vbCrLf))
            Dim uEmail As uEmail = New uEmail(MPS)
            Dim SendResponse As String = ""

            ' uEmail is built from the same MPSettings, and SendEmailEx's Boolean result alone
            ' selects the success or failure reply.
            If uEmail.SendEmailEx(SendTo, Txt.ToString, uEmail.EmailMessageType.AppointmentChange, Nothing, False, False, Subject.ToString) Then
                Dim SendToString As String = ""
                For Each s As String In SendTo
                    SendToString &= s & " "
                Next
                ' The success reply lists the addresses separated by spaces, each followed by a
                ' space (for example "a@x b@y "), and ends with the subject as its third part.
                SendResponse = String.Format("succeeded|{1}Appoinment Update (E-Mail) has been successfully sent to:{1}{1}{2}{1}{1}|{0}", Subject, vbCrLf, SendToString)
            Else
                SendResponse = String.Format("failed|{0}Error Sending E-mail Notification|This may be caused by a slow internet connection. Please contact your Administrator for assistance.", vbCrLf)
            End If
            Return SendResponse

        End If

    End Function

    ''' <summary>
    ''' Only stores the view and the debug flag. No data is loaded until Init or the Get* methods
    ''' run.
    ''' </summary>
    Public Sub New(ByVal view As IAppointmentBook, ByVal Debug As Boolean)
        _view = view
        _debug = Debug
    End Sub

    ''' <summary>
    ''' Serializable holder for a single splitter position value.
    ''' </summary>
    <Serializable()> _
    Public Class SplitterSettings
        Public SplitterPosition As Integer
    End Class
    ''' <summary>
    ''' Loads in a fixed order: practitioners, notes, tasks, SMS, secure messages, statuses, consult
    ''' colours, waiting list, users. Appointments and online bookings are not loaded here and need
    ''' their own calls. In debug mode each MsgBox blocks until it is dismissed.
    ''' </summary>
    Public Sub Init()
        If _debug Then
            MsgBox("AptInit1 - GetPractitioners" & DateTime.Now.ToLongTimeString)
        End If
        GetPractitioners()

        If _debug Then
            MsgBox("AptInit2 - GetNotes" & DateTime.Now.ToLongTimeString)
        End If
        GetNotes()
        GetTasks()
        GetIncomingSMS()
        GetIncomingSecureMessages()

        If _debug Then
            MsgBox("AptInit3 - GetLocations" & DateTime.Now.ToLongTimeString)
        End If
        GetStatuses()

        If _debug Then
            MsgBox("AptInit5 - GetConsultColours" & DateTime.Now.ToLongTimeString)
        End If
        GetConsultColours()

        If _debug Then
            MsgBox("AptInit6 - GetWaitingList" & DateTime.Now.ToLongTimeString)
        End If
        GetWaitingList()

        If _debug Then
            MsgBox("AptInit9 - GetUserList" & DateTime.Now.ToLongTimeString)
        End If
        GetUserList()
    End Sub

    ''' <summary>
    ''' Reads only the first result set. The first column is the key and the sixth is the colour
    ''' integer, and rows whose sixth value is DBNull are skipped. Dictionary.Add throws if the
    ''' first column repeats.
    ''' </summary>
    Private Sub GetConsultColours()
        Dim d As New Dictionary(Of Guid, Integer)
        Dim Rows() As DevExpress.Xpo.DB.SelectStatementResultRow = vwConsultationItems.GetSelectedData.ResultSet(0).Rows
        For Each row In Rows
            If Not IsDBNull(row.Values(5)) Then
                d.Add(row.Values(0), CInt(row.Values(5)))
            End If
        Next
        _view.ConsultColourList = d
    End Sub
    ''' <summary>
    ''' A call made while another is still running returns at once without refreshing. Otherwise
    ''' tasks, SMS, secure messages and client access are refreshed before the appointments
    ''' themselves.
    ''' </summary>
    Public Sub GetAppointments()
        Try
            If GetAppointmentsIsRunning Then
                Exit Sub
            Else
                GetAppointmentsIsRunning = True
            End If

            GetTasks()
            GetIncomingSMS()
            GetIncomingSecureMessages()
            GetUserClientAccessList()

            _appointmentsList = Nothing

            ' Dropping the unit discards any uncommitted appointment edits. Client objects taken
            ' from the old unit through GetClient or GetPhoneNos are no longer shared with the new
            ' list.
            UowAppts = Nothing

            ' The window is the view's old interval from its start date to its end date, both
            ' inclusive. Without one, it runs from 30 days before now to 90 days after now,
            ' keeping the current time of day: at 10:00 on day D it covers D-30 10:00 to D+90
            ' 10:00. Appointments with TypeID other than 0 are included whatever their date.
            If _view.OldInterval IsNot Nothing Then
                _appointmentsList = New XPCollection(Of Appointments)(UowAppts, ((Appointments.Fields.AppointmentDate >= _view.OldInterval.Start.Date) And (Appointments.Fields.AppointmentDate <= _view.OldInterval.End.Date)) Or (Appointments.Fields.TypeID <> 0))
            Else
                _appointmentsList = New XPCollection(Of Appointments)(UowAppts, ((Appointments.Fields.AppointmentDate >= DateAdd(DateInterval.Day, -30, Date.Now)) And (Appointments.Fields.AppointmentDate <= DateAdd(DateInterval.Day, 90, Date.Now))) Or (Appointments.Fields.TypeID <> 0))
            End If
            ' Removing an appointment from this collection marks it deleted in UowAppts, and the
            ' delete reaches the database at the next UpdateAppointments.
            _appointmentsList.DeleteObjectOnRemove = True
            _view.AppointmentList = _appointmentsList
            GetAppointmentsIsRunning = False
        Catch ex As Exception
            ' The guard is cleared before rethrowing, so one failure does not block every later
            ' refresh.
            GetAppointmentsIsRunning = False
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' Only enabled users are loaded, sorted by first-last name. The unit is local and is not kept
    ''' for saving.
    ''' </summary>
    Private Sub GetUserList()
        Dim uowUserList As New UnitOfWork(XpoDefault.DataLayer)
        _userList = New XPCollection(Of Users)(uowUserList, CriteriaOperator.Parse("[UserEnabled] = 1"), New SortProperty("UserFirstLastName", SortingDirection.Ascending))
        _view.UserList = _userList
    End Sub

    ''' <summary>
    ''' Creates and commits a Consultation only when none exists for the GUID, so repeated calls
    ''' leave exactly the first one.
    ''' </summary>
    Public Sub AddConsultation(ByVal ApptGUID As Guid)
        Dim uowConsults As New UnitOfWork(XpoDefault.DataLayer)
        Dim consultList As New XPCollection(Of Consultation)(uowConsults, (Consultation.Fields.AppointmentGUID = ApptGUID))
        consultList.Load()
        If consultList.Count = 0 Then
            Dim newConsult As Consultation = New Consultation(uowConsults)
            newConsult.AppointmentGUID = ApptGUID
            consultList.Add(newConsult)
            uowConsults.CommitChanges()
        End If
    End Sub

    ''' <summary>
    ''' Works on the view's current AppointmentGUID and deletes only when exactly one consultation
    ''' matches. With zero or several matches, or on any exception, nothing changes and the caller
    ''' is not told.
    ''' </summary>
    Public Sub DeleteConsultation()
        Dim uowConsults As New UnitOfWork(XpoDefault.DataLayer)
        Dim consultList As New XPCollection(Of Consultation)(uowConsults, (Consultation.Fields.AppointmentGUID = _view.AppointmentGUID))
        consultList.Load()

        Try
            If consultList.Count = 1 Then
                consultList(0).Delete()
                uowConsults.CommitChanges()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reading Count loads the collection. If there is no record the result is True; otherwise only
    ''' the first match's TextFieldsAreEmpty decides.
    ''' </summary>
    Public Shared Function ConsultationRecordEmpty(ByVal AppointmentGUID As Guid) As Boolean

        Dim uowConsults As New UnitOfWork(XpoDefault.DataLayer)
        Dim consultList As New XPCollection(Of Consultation)(uowConsults, (Consultation.Fields.AppointmentGUID = AppointmentGUID))

        If consultList.Count = 0 Then
            Return True
        Else
            Return consultList(0).TextFieldsAreEmpty()
        End If

    End Function

    ''' <summary>
    ''' Keeps referral usage counts correct when an appointment's referral changes. Every referral
    ''' that gained or lost the appointment is recounted by UpdateReferral. Referral is typed Object
    ''' but must hold a Data.Referral when it is not Nothing, or CType throws.
    ''' </summary>
    Public Sub CheckAppointmentReferral(ByVal InitialReferral As Referral, ByVal Referral As Object, ByRef Client As Client)
        Dim Referral_GUID As Guid
        Dim CurrentReferral_GUID As Guid

        If Not IsNothing(Referral) Then

            Dim AppointmentReferral As Data.Referral = CType(Referral, Data.Referral)

            If IsNothing(InitialReferral) Then
                Referral_GUID = Guid.Empty
            Else
                Referral_GUID = InitialReferral.ReferralGUID
            End If

            If IsNothing(AppointmentReferral) Then
                CurrentReferral_GUID = Guid.Empty
            Else
                CurrentReferral_GUID = AppointmentReferral.ReferralGUID
            End If

            ' Worked cases: initial R1 and current R2 recounts both; initial none and current R2
            ' recounts R2; initial R1 and current none recounts R1; the same referral on both
            ' sides recounts it once.
            If Not CurrentReferral_GUID.Equals(Referral_GUID) Then
                'Referral on appointment is differnt
                'deactivate previous referral
                If Referral_GUID.Equals(Guid.Empty) Then
                    'initial referral was nothing
                    UpdateReferral(CurrentReferral_GUID, Client)
                ElseIf CurrentReferral_GUID = Guid.Empty Then
                    'current referral was nothing
                    UpdateReferral(Referral_GUID, Client)
                Else
                    'current and initial are different referrals (and both not empty)
                    UpdateReferral(CurrentReferral_GUID, Client)
                    ' Both referrals are recounted because one lost this appointment and the other
                    ' gained it.
                    UpdateReferral(Referral_GUID, Client)
                End If
            Else
                'Referrals are the same so just update e.g. ages and deactive on appointment.
                UpdateReferral(Referral_GUID, Client)
            End If

        Else
            'no appointment referral - deactivate previous referral from database

            If Not IsNothing(InitialReferral) Then
                ' The referral was removed from the appointment, so only the old one needs
                ' recounting.
                Referral_GUID = InitialReferral.ReferralGUID
                UpdateReferral(Referral_GUID, Client) 'CheckAppointmentReferral with no appointment referral and non nothing prerefId.
            End If

        End If

    End Sub

    ''' <summary>
    ''' Does nothing when ReferralGUID is Nothing or Guid.Empty; otherwise it must be a boxed Guid.
    ''' It counts the non-cancelled appointments pointing at the referral, stores that count in
    ''' EAPReferralQtyUsed, and copies it onto the client's loaded referral. For example, three
    ''' appointments with one cancelled store 2. Client must not be Nothing.
    ''' </summary>
    Public Shared Sub UpdateReferral(ByVal ReferralGUID As Object, ByRef Client As Client)

        If Not IsNothing(ReferralGUID) Then

            If CType(ReferralGUID, Guid) <> Guid.Empty Then

                Dim cmd As IDbCommand = Config.getDBCommand
                Try
                    Dim Val As Integer = 0

                    With cmd
                        .Connection.Open()
                        .CommandText = String.Format("SELECT COUNT(AppointmentGUID) FROM Appointments WHERE AppointmentReferralGUID = '{0}' AND AppointmentCancelled = 0", CType(ReferralGUID, Guid))
                        ' ExecuteScalar returns Object, which is converted implicitly to Integer
                        ' here.
                        Val = .ExecuteScalar

                        .CommandText = String.Format("UPDATE Referral SET EAPReferralQtyUsed = {0} WHERE ReferralGUID = '{1}'", Val, CType(ReferralGUID, Guid))
                        .ExecuteNonQuery()

                        ' If the referral is not in the client's loaded Referrals collection, only
                        ' the database row is updated.
                        Dim r As Referral = Client.Referrals.Lookup(ReferralGUID)
                        If Not r Is Nothing Then
                            r.EAPReferralQtyUsed = Val
                        End If

                    End With

                Finally
                    ' The connection is closed even when either command throws.
                    If cmd.Connection.State <> ConnectionState.Closed Then
                        cmd.Connection.Close()
                    End If
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Loads the notes for the view's selected day that are public or addressed to the current
    ''' user. The range is half-open: a selected time of 14:30 gives midnight of that day up to, but
    ''' not including, the next midnight. On any exception the view keeps its previous list.
    ''' </summary>
    Public Sub GetNotes()
        Try
            _uowNotes = New UnitOfWork(XpoDefault.DataLayer)
            Dim d As New Date(_view.SelectedDate.Year, _view.SelectedDate.Month, _view.SelectedDate.Day)
            Dim dd As Date = DateAdd(DateInterval.Day, 1, d)

            Dim crit As CriteriaOperator = CriteriaOperator.Parse("(IsPublic = 1 OR SendToUserID = ?) AND NoteDate >= ? AND NoteDate < ?", _view.UserID, d, dd)

            _notesList = New XPCollection(Of Notes)(_uowNotes, crit)
            _view.NotesList = _notesList
        Catch ex As Exception

        End Try
    End Sub


    Public Sub GetTasks()
        _uowTasks = New UnitOfWork(XpoDefault.DataLayer)
        ' Loads every task with Completed = 0, including SMS replies, which GetIncomingSMS also
        ' loads into a separate unit.
        _taskList = New XPCollection(Of Task)(_uowTasks, New BinaryOperator("Completed", 0, BinaryOperatorType.Equal))
        _view.TaskList = _taskList
    End Sub

    Public Sub GetIncomingSMS()
        _uowIncomingSMS = New UnitOfWork(XpoDefault.DataLayer)
        _incomingSMSList = New XPCollection(Of Task)(_uowIncomingSMS, CriteriaOperator.Parse("Completed = 0 AND IsSMSReply = 1"))

        ' The property returns the field that was just set, so the view receives the new
        ' collection.
        _view.IncomingSMSList = IncomingSMSList
    End Sub

    ''' <summary>
    ''' Rescans the incoming folder only when at least one secure-messaging option is active and the
    ''' folder exists. GetFiles lists top-level files only. In every other case the view is given
    ''' the previous list again, or Nothing if no scan has ever succeeded.
    ''' </summary>
    Public Sub GetIncomingSecureMessages()
        If _view.MPS.ArgusActive OrElse _view.MPS.MedicalObjectsActive OrElse _view.MPS.ReferralNetActive Then
            If IO.Directory.Exists(_view.MPS.SecureMessagesIncomingFolder) Then
                _incomingSecureMessageList = New List(Of SecureMessageDetails)
                For Each f As String In My.Computer.FileSystem.GetFiles(_view.MPS.SecureMessagesIncomingFolder)
                    Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(f)
                    Dim smd As New SecureMessageDetails With {.FilePath = f, .FileName = fi.Name}
                    _incomingSecureMessageList.Add(smd)
                Next
            End If
        End If

        _view.IncomingSecureMessageList = IncomingSecureMessageList
    End Sub

    Public Sub GetOnlineBookings()
        _uowOnlineBookings = New UnitOfWork(XpoDefault.DataLayer)
        ' Only bookings with status 2 or 5 are loaded. Init does not call this method, and
        ' UpdateOnlineBookings reloads through it.
        _onlineBookingList = New XPCollection(Of OnlineBooking)(_uowOnlineBookings, CriteriaOperator.Parse("OnlineBookingStatusID = 2 OR OnlineBookingStatusID = 5"))

        _view.OnlineBookingList = OnlineBookingList
    End Sub

    Public Sub GetUserClientAccessList()
        ' Runs on every GetAppointments refresh, so changes to client access are picked up with
        ' each appointment reload.
        PermissionsManager.LoadClientAccessListForUser()
    End Sub


    Private Sub GetStatuses()
        Dim uowStatusList As New UnitOfWork(XpoDefault.DataLayer)
        ' Only statuses not flagged Inactive are offered. The unit is local, so changes to these
        ' objects are not saved by this presenter.
        Dim statusList As New XPCollection(Of AppointmentStatus)(uowStatusList, New BinaryOperator(AppointmentStatus.Fields.Inactive.PropertyName, False))
        _view.StatusList = statusList
    End Sub

    ''' <summary>
    ''' Only updates existing visibility rows for the view's user and the given practitioner, and
    ''' commits them at once. When no row exists, nothing is created and the call has no effect.
    ''' </summary>
    Public Sub SavePractitioner(ByVal PractitionerID As Integer, ByVal IsVisible As Boolean)
        Dim uowPract As New UnitOfWork(XpoDefault.DataLayer)
        Dim calendarVisibilities As New XPCollection(Of CalendarVisibility)(uowPract, (CalendarVisibility.Fields.User.UserID = _view.UserID) And _
                                                                               (CalendarVisibility.Fields.Practitioner.UserID = PractitionerID))

        For Each clav As CalendarVisibility In calendarVisibilities
            If clav.Practitioner.UserID = PractitionerID Then
                clav.ShowCalendar = IsVisible
            End If
        Next
        uowPract.CommitChanges()
    End Sub

    Public Sub SaveWaitList()
        ' Requires GetWaitingList to have run (Init does this). Because that list deletes on
        ' remove, rows removed in the view are deleted here.
        _uowWaitingList.CommitChanges()
    End Sub

    Public Sub GetPractitioners()
        ' The practitioners come from vwAvailableCalendars for the view's UserID.
        _practitionerListView = vwAvailableCalendars.GetList(_view.UserID)
        _view.Practitioners = _practitionerListView

    End Sub


    Public Function ClientHasRedFlag(ByVal client As Client) As Boolean
        Return client.RedFlag
    End Function



    Public Function GetClientRedFlagNote(ByVal client As Client) As String
        'Red Flag note is a memo and may be Null in the database
        '(Red Flag check box can be checked while the red flag note is null)
        Dim ClientRedNote As String

        ' A DBNull note is returned as an empty string.
        If IsDBNull(client.RedFlagNote) Then
            ClientRedNote = ""
            Return ClientRedNote
        End If

        ClientRedNote = client.RedFlagNote
        Return ClientRedNote
    End Function

    Public Function GetIncompleteTasks(ByVal client As Client) As Integer
        Return client.IncompleteTaskCount()
    End Function

    ''' <summary>
    ''' Returns False without loading when the setting is off. Otherwise the cache is loaded on
    ''' first use, and having a row in the view is what counts as an outstanding balance.
    ''' </summary>
    Public Function ClientHasOutstandingBalance(ByVal cGuid As Guid) As Boolean
        If Not _view.MPS.ShowOutstandingBalance Then Return False
        If IsNothing(_outstandingBalance) Then
            LoadOutstandingBalance()
        End If
        Return _outstandingBalance.ContainsKey(cGuid)
    End Function

    ''' <summary>
    ''' If loading fails, for example when ToDictionary meets a duplicate ClientGUID, the exception
    ''' is swallowed and the empty dictionary created just before remains. With the setting off the
    ''' field stays untouched.
    ''' </summary>
    Public Sub LoadOutstandingBalance()
        Try
            If _view.MPS.ShowOutstandingBalance Then
                Using wUow As New UnitOfWork(XpoDefault.DataLayer)
                    Dim results As ICollection(Of vwOutstandingBalance) = wUow.GetObjectsFromQuery(Of vwOutstandingBalance)(STR_OutstandingBalanceQuery)
                    _outstandingBalance = New Dictionary(Of Guid, vwOutstandingBalance)
                    _outstandingBalance = results.ToDictionary(Function(p) p.ClientGUID)
                End Using
            End If
        Catch ex As Exception
            'Dont worry about it.
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when the setting is off. The dictionary indexer throws KeyNotFoundException for a
    ''' client with no row, so check ClientHasOutstandingBalance first.
    ''' </summary>
    Public Function GetOutstandingBalance(ByVal cGuid As Guid) As Decimal
        If Not _view.MPS.ShowOutstandingBalance Then Return 0

        If IsNothing(_outstandingBalance) Then
            LoadOutstandingBalance()
        End If

        Return System.Convert.ToDecimal(_outstandingBalance(cGuid).GetMemberValue("Outstanding"))
    End Function

    Public Function GetPhoneNos(ByVal ClientGuid As Guid, ByVal IsTooltip As Boolean) As String

        ' The client is fetched from the appointments unit, so it is the same object as the
        ' appointments' clients. A missing key yields Nothing, which the other overload then
        ' dereferences.
        Return GetPhoneNos(UowAppts.GetObjectByKey(Of Client)(ClientGuid), IsTooltip)

    End Function


    Public Function GetPhoneNos(ByVal Client As Client, ByVal IsTooltip As Boolean) As String
        Return Client.PhoneNumbers(IsTooltip)
    End Function


    ''' <summary>
    ''' Because the client lives in UowAppts, edits made through it are saved by UpdateAppointments
    ''' and are lost if GetAppointments resets that unit first.
    ''' </summary>
    Public Overloads Function GetClient(ByVal clientGUID As Guid) As Client
        Return UowAppts.GetObjectByKey(Of Client)(clientGUID)
    End Function


    Public Sub UpdateAppointments()
        ' Commits every pending change in the appointments unit, including deletions from the
        ' list, and does not reload.
        UowAppts.CommitChanges()
    End Sub

    Public Sub DeleteNote(ByVal NoteGUID As Guid)
        ' The GUID must belong to the currently loaded notes list. Afterwards the notes are
        ' reloaded into a new unit.
        _uowNotes.Delete(_notesList.Lookup(NoteGUID))
        _uowNotes.CommitChanges()

        GetNotes()

    End Sub

    Public Sub DeleteTask(ByVal taskGUID As Guid)
        _uowTasks.Delete(_taskList.Lookup(taskGUID))
        _uowTasks.CommitChanges()

        ' The reload goes through GetAppointments, so appointments and the other lists are
        ' refreshed too. It is skipped entirely if GetAppointments is already running.
        GetAppointments()

    End Sub

    Public Sub UpdateNotes()
        _uowNotes.CommitChanges()
        GetNotes()
    End Sub

    Public Sub UpdateTasks()

        _uowTasks.CommitChanges()

        ' As in DeleteTask, the tasks reload is part of a full GetAppointments refresh.
        GetAppointments()

    End Sub

    Public Sub UpdateIncomingSMS()
        _uowIncomingSMS.CommitChanges()
        GetIncomingSMS()
    End Sub

    Public Sub UpdateOnlineBookings()
        _uowOnlineBookings.CommitChanges()
        GetOnlineBookings()
    End Sub

    ''' <summary>
    ''' Returns read-only when the current user has no visibility row for the practitioner;
    ''' otherwise the first row's flag decides. It uses PermissionsManager.CurrentUser, while
    ''' SavePractitioner uses the view's UserID.
    ''' </summary>
    Public Function PractitionerIsReadonly(ByVal PractitionerID As Integer) As Boolean
        Dim wUow As New UnitOfWork(XpoDefault.DataLayer)
        Dim CalendarReadOnly As Boolean = True
        Dim calendarVisibilities As New XPCollection(Of CalendarVisibility)(wUow, (CalendarVisibility.Fields.User.UserID = PermissionsManager.CurrentUser.UserID) And _
                                                                                (CalendarVisibility.Fields.Practitioner.UserID = PractitionerID))
        If calendarVisibilities.Count > 0 Then
            CalendarReadOnly = calendarVisibilities(0).CalendarReadOnly
        End If
        Return CalendarReadOnly
    End Function

    ''' <summary>
    ''' Counts every appointment of the client, cancelled ones included. The result is True only for
    ''' a count of exactly 1; a count of 0 or 2 falls through and returns the default False.
    ''' Failures are rethrown after the connection is closed.
    ''' </summary>
    Public Shared Function IsFirstAppointment(ByVal ClientGUID As Guid) As Boolean
        Dim cmd As IDbCommand
        Dim val As Integer
        Dim sql As String = String.Format("SELECT COUNT(AppointmentGUID) FROM Appointments WHERE ClientGUID = '{0}'", ClientGUID)

        cmd = Config.getDBCommand()

        Try
            cmd.CommandText = sql
            With cmd
                cmd.Connection.Open()
                val = .ExecuteScalar
            End With

        Catch
            Throw
        Finally
            cmd.Connection.Close()
        End Try

        If val = 1 Then
            Return True
        End If
    End Function

    Public Function IsAppointmentInvoiced(ByVal Appointment As Appointments) As Boolean

        ' The appointment GUID is passed as a string.
        Return vwAppointmentInvoiced.GetIsInvoiced(Appointment.AppointmentGUID.ToString)

    End Function

    Public Function IsAppointmentLinkedToQuote(ByVal Appointment As Appointments) As Boolean

        Return vwAppointmentInvoiced.GetIsLinkedToQuote(Appointment.AppointmentGUID.ToString)

    End Function

    ''' <summary>
    ''' Takes the first of the client's quotes that has an item linked to this appointment. It
    ''' clears the appointment on every item of that quote, sets the status to invoiceStatus if it
    ''' is positive and to 1 otherwise, commits, and stops. Returns False when no quote matches.
    ''' </summary>
    Public Function UnlinkQuote(ByVal Appointment As Appointments, Optional ByVal invoiceStatus As Integer = 0) As Boolean
        Dim res As Boolean = False
        Dim wUow As New UnitOfWork(XpoDefault.DataLayer)
        Dim qList As XPCollection(Of GeneralLedger) = New XPCollection(Of GeneralLedger)(wUow, (GeneralLedger.Fields.Client.ClientGUID = Appointment.Client.ClientGUID) And (GeneralLedger.Fields.GLTransactionTypeID = TransactionType.Quote))
        For Each q As GeneralLedger In qList
            If q.InvoicesItems.FirstOrDefault(Function(r As InvoicesItems) r.Appointment IsNot Nothing AndAlso r.Appointment.AppointmentGUID = Appointment.AppointmentGUID) IsNot Nothing Then
                For Each qqq As InvoicesItems In q.InvoicesItems
                    qqq.Appointment = Nothing
                Next

                If invoiceStatus > 0 Then
                    q.InvoiceStatus = invoiceStatus
                Else
                    q.InvoiceStatus = 1
                End If
                q.Save()
                wUow.CommitChanges()
                res = True
                Exit For
            End If
        Next

        Return res
    End Function

    Public Function GetUnlinkedQuotes(ByVal Appointment As Appointments) As XPCollection(Of GeneralLedger)
        Dim wUow As New UnitOfWork(XpoDefault.DataLayer)
        ' Starts from the client's quotes that are not in either voided status, then removes those
        ' with no items and those with any item already linked to an appointment.
        Dim qList As XPCollection(Of GeneralLedger) = New XPCollection(Of GeneralLedger)(wUow, (GeneralLedger.Fields.Client.ClientGUID = Appointment.Client.ClientGUID) And (GeneralLedger.Fields.GLTransactionTypeID = TransactionType.Quote) And (GeneralLedger.Fields.InvoiceStatus <> InvoiceStatusType.VoidedInvoice) And (GeneralLedger.Fields.InvoiceStatus <> InvoiceStatusType.VoidedByUser))
        ' The loop runs backwards so that removing an item does not shift the items still to be
        ' checked. DeleteObjectOnRemove is not set here, so Remove only drops the quote from the
        ' collection. The returned collection stays bound to wUow.
        For x As Integer = qList.Count - 1 To 0 Step -1
            Dim glc As GeneralLedger = qList(x)
            If glc.InvoicesItems.FirstOrDefault(Function(r As InvoicesItems) r.Appointment IsNot Nothing) IsNot Nothing Or glc.InvoicesItems.Count = 0 Then
                qList.Remove(glc)
            End If
        Next
        Return qList
    End Function

    ''' <summary>
    ''' Returns a DataSet with a Quotes table and an InvoiceItems table related by GLGUID. Selected
    ''' starts at 0 for use as a check column. A quote qualifies when at least one of its items has
    ''' no appointment, and only those unlinked items are listed. If no quote is found, the DataSet
    ''' has no tables.
    ''' </summary>
    Public Function GetUnlinkedQuotesDataSet(ByVal Appointment As Appointments) As DataSet
        Dim sql As String = String.Empty
        Dim ds As DataSet = New DataSet()

        Dim cmd As IDbCommand = Config.getDBCommand
        sql = String.Format("SELECT Distinct Cast(0 as bit) as Selected, GeneralLedger.GLID,  GeneralLedger.GLTransactionDateTime AS QuoteDate, GeneralLedger.GLAmount, GeneralLedger.GLGUID FROM GeneralLedger 
                            INNER JOIN InvoicesItems ON InvoicesItems.GLGUID = GeneralLedger.GLGUID 
                            WHERE GLTransactionTypeID = 5 AND (InvoiceStatus != 6 AND InvoiceStatus != 5) AND ClientGUID = '{0}' AND InvoicesItems.InvoiceItemAppointmentGUID IS NULL 
                             ORDER BY GeneralLedger.GLTransactionDateTime desc", Appointment.Client.ClientGUID)

        Dim reader As IDataReader

        Try
            With cmd
                .CommandType = CommandType.Text
                .CommandText = sql
                .Connection.Open()
                reader = .ExecuteReader
                ' The table is created from the reader's schema on the first row. The DataType
                ' entry is a Type whose name Type.GetType resolves back, so a query that returns
                ' no rows adds no table.
                Dim dt As DataTable = Nothing
                While reader.Read
                    If dt Is Nothing Then
                        dt = New DataTable("Quotes")
                        Dim dtSchema As DataTable = reader.GetSchemaTable
                        For Each row As DataRow In dtSchema.Rows
                            dt.Columns.Add(row.Item("ColumnName").ToString, Type.GetType(row.Item("DataType").ToString))
                        Next
                    End If
                    Dim datarow As DataRow = dt.NewRow()
                    Dim objItemArray(dt.Columns.Count - 1) As Object
                    reader.GetValues(objItemArray)
                    datarow.ItemArray = objItemArray
                    dt.Rows.Add(datarow)
                End While
                If Not dt Is Nothing Then
                    ds.Tables.Add(dt)

                    ' The first reader is never closed explicitly. Closing the connection ends it,
                    ' and the command cannot run again on the connection while that reader is
                    ' still open.
                    If .Connection.State <> ConnectionState.Closed Then
                        .Connection.Close()
                    End If
                    sql = String.Format("SELECT InvoicesItems.ItemOrder, InvoicesItems.InvoiceItemCode, InvoicesItems.InvoiceItemDescription, InvoicesItems.GLGUID FROM GeneralLedger 
                                    INNER JOIN InvoicesItems ON InvoicesItems.GLGUID = GeneralLedger.GLGUID 
                                    WHERE GLTransactionTypeID = 5 AND (InvoiceStatus != 6 AND InvoiceStatus != 5) AND ClientGUID = '{0}' AND InvoicesItems.InvoiceItemAppointmentGUID IS NULL", Appointment.Client.ClientGUID)
                    .CommandText = sql
                    .Connection.Open()
                    ' CloseConnection ties the connection to the reader, and the explicit close
                    ' below then ends both.
                    reader = .ExecuteReader(CommandBehavior.CloseConnection)

                    Dim pt As DataTable = Nothing
                    While reader.Read
                        If pt Is Nothing Then
                            pt = New DataTable("InvoiceItems")
                            Dim dtSchema As DataTable = reader.GetSchemaTable
                            For Each row As DataRow In dtSchema.Rows
                                pt.Columns.Add(row.Item("ColumnName").ToString, Type.GetType(row.Item("DataType").ToString))
                            Next
                        End If
                        Dim datarow As DataRow = pt.NewRow()
                        Dim objItemArray(pt.Columns.Count - 1) As Object
                        reader.GetValues(objItemArray)
                        datarow.ItemArray = objItemArray
                        pt.Rows.Add(datarow)
                    End While
                    If Not pt Is Nothing Then
                        ds.Tables.Add(pt)
                        ' The relation's constraint needs every item's GLGUID to exist in Quotes.
                        ' Both queries share the same WHERE clause, so each item's quote was read
                        ' first, and DISTINCT keeps one parent row per GLGUID.
                        ds.Relations.Add("QuoteInvoiceItems", ds.Tables("Quotes").Columns("GLGUID"), ds.Tables("InvoiceItems").Columns("GLGUID"))
                    End If
                    If .Connection.State <> ConnectionState.Closed Then
                        .Connection.Close()
                    End If
                End If

            End With
        Finally
            ' The connection is closed also when no quote is found or a call fails.
            If cmd.Connection.State <> ConnectionState.Closed Then
                cmd.Connection.Close()
            End If
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Converts the quote linked to the appointment into an invoice. Returns False when no GL entry
    ''' is linked (Guid.Empty) or when the linked entry is no longer a quote. It also updates the
    ''' AppointmentGLGUID property as a side effect.
    ''' </summary>
    Public Function ConvertQuoteToInvoice(ByVal Appointment As Appointments) As Boolean
        Dim res As Boolean = False
        GetAppointmentGLGuid(Appointment.AppointmentGUID)
        If Not AppointmentGLGUID.Equals(Guid.Empty) Then
            Dim wUow As New UnitOfWork(XpoDefault.DataLayer)
            Dim qList As New XPCollection(Of GeneralLedger)(wUow, (GeneralLedger.Fields.Client.ClientGUID = Appointment.Client.ClientGUID))
            Dim g As GeneralLedger = qList.FirstOrDefault(Function(r As GeneralLedger) r.GLGUID = AppointmentGLGUID AndAlso r.GLTransactionTypeID = TransactionType.Quote)
            If g IsNot Nothing Then
                g.GLTransactionTypeID = TransactionType.Invoice
                g.Save()
                wUow.CommitChanges()
                res = True
            End If
        End If
        Return res

    End Function

    Public Function GetAppointmentGLGuid(ByVal AppointmentGUID As Guid) As Guid
        ' The value is kept in the property as well as returned, and ConvertQuoteToInvoice relies
        ' on that.
        AppointmentGLGUID = vwAppointmentInvoiced.GetGLGUID(AppointmentGUID)
        Return AppointmentGLGUID
    End Function


    '   ----------------------------------------------------------------------------------------
#Region "       Properties"

    Public Property AppointmentGLGUID() As Guid
        Get
            Return _appointmentGLGUID
        End Get
        Set(value As Guid)
            _appointmentGLGUID = value
        End Set
    End Property

    ''' <summary>
    ''' These read-only properties return whatever the matching Get* last assigned, and Nothing
    ''' until that method has run.
    ''' </summary>
    Public ReadOnly Property AppointmentList() As XPCollection(Of Appointments)
        Get
            Return _appointmentsList
        End Get
    End Property

    Public ReadOnly Property NotesList() As XPCollection(Of Notes)
        Get
            Return _notesList
        End Get
    End Property

    Public ReadOnly Property TaskList() As XPCollection(Of Task)
        Get
            Return _taskList
        End Get
    End Property

    Public ReadOnly Property IncomingSMSList() As XPCollection(Of Task)
        Get
            Return _incomingSMSList
        End Get
    End Property

    Public ReadOnly Property IncomingSecureMessageList() As List(Of SecureMessageDetails)
        Get
            Return _incomingSecureMessageList
        End Get
    End Property

    Public ReadOnly Property OnlineBookingList() As XPCollection(Of OnlineBooking)
        Get
            Return _onlineBookingList
        End Get
    End Property

    '   ----------------------------------------------------------------------------------------
#End Region

    ''' <summary>
    ''' Adds the number as a primary phone in the client's own session. The loop keeps the last
    ''' mobile phone type found and leaves the type unset if there is none. The session must be a
    ''' UnitOfWork, or DirectCast throws, and the commit saves every pending change in that session.
    ''' </summary>
    Public Sub AddMobileNumber(ByVal client As Client, ByVal MobileNo As String)
        Dim phone As New Phone(client.Session)
        phone.Client = client
        phone.PhoneNo = MobileNo
        phone.PrimaryPhone = True

        'get phonetype from collection
        For Each p As PhoneType In New XPCollection(Of PhoneType)(client.Session)
            If p.IsMobilePhoneType Then phone.PhoneType = p
        Next

        client.Session.Save(phone)
        DirectCast(client.Session, UnitOfWork).CommitChanges()
        client.Reload()
    End Sub

    ''' <summary>
    ''' Works like AddMobileNumber: it commits the client's whole UnitOfWork and then reloads the
    ''' client so its collections show the new address.
    ''' </summary>
    Public Sub AddEmailAddress(ByRef client As Client, ByVal Email As String)

        Dim emailAddress As New Data.Email(client.Session)
        emailAddress.Client = client
        emailAddress.EmailAddress = Email
        emailAddress.PrimaryEmail = True
        client.Session.Save(emailAddress)
        DirectCast(client.Session, UnitOfWork).CommitChanges()
        client.Reload()
    End Sub

    ''' <summary>
    ''' Each call starts a new unit, and deleting on remove lets SaveWaitList delete the rows
    ''' removed in the view.
    ''' </summary>
    Public Sub GetWaitingList()
        _uowWaitingList = Nothing
        _uowWaitingList = New UnitOfWork(XpoDefault.DataLayer)
        Dim waitList As New XPCollection(Of WaitingList)(_uowWaitingList)
        waitList.DeleteObjectOnRemove = True
        _view.WaitingList = waitList
    End Sub

    ''' <summary>
    ''' The reminder is saved into the appointment's session but not committed. It is persisted when
    ''' that session commits, for example through UpdateAppointments for appointments from UowAppts.
    ''' </summary>
    Public Sub AddAppointmentReminder(ByVal appointment As Appointments, ByVal SMS As Boolean, ByVal Email As Boolean, ByVal Phone As Boolean)

        Dim reminder As New AppointmentReminder(appointment.Session)
        reminder.Appointment = appointment
        reminder.AppointmentEmailReminder = Email
        reminder.AppointmentPhoneReminder = Phone
        reminder.AppointmentSMSReminder = SMS
        appointment.Session.Save(reminder)
    End Sub

    ''' <summary>
    ''' The getter creates a UOWBPA on the default data layer whenever the field is Nothing, and the
    ''' setter lets GetAppointments force a new one.
    ''' </summary>
    Public Property UowAppts() As UOWBPA
        Get

            If IsNothing(_uowAppts) Then

                _uowAppts = New UOWBPA(XpoDefault.DataLayer)

            End If

            Return _uowAppts

        End Get
        Set(value As UOWBPA)

            _uowAppts = value

        End Set
    End Property

    ''' <summary>
    ''' Simple storage; no other member of this class reads or sets it.
    ''' </summary>
    Public Property ClientList As ICollection(Of UserVisibleClientList)
        Get
            Return _ClientList
        End Get
        Set(value As ICollection(Of UserVisibleClientList))
            _ClientList = value
        End Set
    End Property

    ''' <summary>
    ''' A missing practitioner is never treated as the user who made the change.
    ''' </summary>
    Private Function IsPractitionerSameAsUser(ByVal Practitioner As Users, ByVal CurrentUserID As Integer) As Boolean

        If Practitioner Is Nothing Then
            Return False
        Else
            Return Practitioner.UserID = CurrentUserID
        End If

    End Function

End Class
