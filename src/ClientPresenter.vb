' Presents one client record to an IClient view and edits it. It keeps separate XPO units of work
' for client details, consultations, contacts and lookup lists, so each area can be committed on
' its own. The constructor builds the client-details and lookup units of work and fills every
' lookup list. LoadClient then swaps in a fresh client-details unit of work, rebinds the lists
' tied to it, fetches the client, applies its permissions and loads contacts. LoadAppointment and
' LoadContacts read ClientPermissions and the view's client, so a client must be loaded first. A
' ClientFolder created on demand from the last requested GUID serves the image and save-location
' calls.
Imports vellaLix.Data
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports System.Drawing
Imports DevExpress.XtraScheduler.iCalendar.Components
Imports System.Data.SqlClient
Imports LumiSoft.Net


<Serializable()>
Public Class ClientPresenter
	Implements IDisposable

	''' <summary>
	''' Client object owned by the current ClientDetailsUOW; Nothing after an empty GUID is loaded
	''' or when FindObject finds no match.
	''' </summary>
	Private _theClient As Client
	Private _view As IClient = Nothing
	''' <summary>
	''' Consultations for the open appointment, held in ConsultationsUOW and handed to the view.
	''' </summary>
	Private _consultation As XPCollection(Of Consultation)
	Private _AddressTypeModel As XPCollection(Of AddressType)
	Private _PhoneTypeModel As XPCollection(Of PhoneType)
	Private _HealthFundModel As XPCollection(Of HealthFund)
	Private _TitleModel As XPCollection(Of Titles)
	Private _PostcodeModel As XPCollection(Of Postcode)
	Private _ReferrersModel As XPCollection(Of Referrers)
	Private _PractitionerModel As XPCollection(Of Users)
	Private _PaymentTypeModel As XPCollection(Of PaymentTypes)
	Private _ClientAppointments_Past As XPCollection(Of Appointments)
	Private _ClientSegments As XPCollection(Of ClientSegment)
	Private _InsuranceTypeModel As XPCollection(Of InsuranceType)
	Private _BenefitTypeModel As XPCollection(Of BenefitType)
	Private _ReferralReasonModel As XPCollection(Of ReferralReason)
	Private _SupplementsModel As XPCollection(Of Supplements)
	Private _MedicalConditionModel As XPCollection(Of MedicalConditions)
	''' <summary>
	''' Consultations of the appointment treated as the one before the open appointment; shown on
	''' the most recent consultation page.
	''' </summary>
	Private _mostPreviousConsultation As XPCollection(Of Consultation)
	Private _medicationsModel As XPCollection(Of Medications)
	Private _occupationsModel As XPCollection(Of Occupations)
	Private _contactTypesModel As XPCollection(Of ContactTypes)
	Private _ethnicityModel As XPCollection(Of Ethnicity)
	Private _thirdPartyModel As XPCollection(Of Client)
	Private _maritalStatusModel As XPCollection(Of MaritalStatus)
	Private _taskTemplateModel As XPCollection(Of TaskTemplate)
	Private _segmentModel As XPCollection(Of Segment)
	''' <summary>
	''' Built on first use from _clientGUID and cleared by LoadClient, so the next image or location
	''' call rebuilds it for the newly loaded client.
	''' </summary>
	Private _clientFolder As ClientFolder
	''' <summary>
	''' Set by LoadClient for any non-empty GUID, even one with no matching client; contacts,
	''' reminders and the client folder all filter or key on it.
	''' </summary>
	Private _clientGUID As Guid

	Public Event LoadPreviousAppointment()

	''' <summary>
	''' These three levels are copied from ClientPermissions in LoadClient; ConsultationVisibility
	''' decides whether appointment and previous-consultation lookups are limited to the current
	''' user.
	''' </summary>
	Public ClientDemographicsVisibility As ClientPermissions.ClientDemographicVisibility
	Public ClientHistoryVisibility As ClientPermissions.ClientHistoryVisibility
	Public ConsultationVisibility As ClientPermissions.ClientConsultationVisibility

	Private disposedValue As Boolean

	''' <summary>
	''' The view must be ready at once, because Init pushes every lookup list into it before the
	''' constructor returns.
	''' </summary>
	Public Sub New(ByVal view As IClient)
		_view = view
		Init()
	End Sub

	''' <summary>
	''' The order matters: ClientDetailsUOW must exist before LoadLookups reads the task template,
	''' practitioner and segment lists through it, and LookupsUOW must exist before
	''' LoadLookups(True) builds the other lists.
	''' </summary>
	Private Sub Init()
		InitNewClientDetailsUOW()
		LookupsUOW = New UnitOfWork(XpoDefault.DataLayer)
		LoadLookups(True)

	End Sub

	''' <summary>
	''' Each call replaces ClientDetailsUOW with a new unit of work that tracks property changes and
	''' uses optimistic locking with the Ignore read behaviour.
	''' </summary>
	Private Sub InitNewClientDetailsUOW()
		ClientDetailsUOW = New UOWBPA(XpoDefault.DataLayer)
		With ClientDetailsUOW
			.TrackPropertiesModifications = True
			.OptimisticLockingReadBehavior = OptimisticLockingReadBehavior.Ignore
			.LockingOption = LockingOption.Optimistic
		End With
	End Sub


	''' <summary>
	''' Holds the loaded client and its child collections. It is replaced on every LoadClient, so
	''' objects fetched earlier belong to a discarded unit of work.
	''' </summary>
	Public Property ClientDetailsUOW() As UOWBPA

	''' <summary>
	''' Created anew by each LoadAppointment call and committed by SaveConsultation.
	''' </summary>
	Public Property ConsultationsUOW() As UOWBPA

	''' <summary>
	''' Created anew by each LoadContacts call through its backing field and committed by
	''' SaveContacts.
	''' </summary>
	Public Property ContactsUOW() As UOWBPA

	''' <summary>
	''' Holds the lookup lists built with LoadAll; UpdateLookups commits it and ReloadLookups
	''' replaces it.
	''' </summary>
	Public Property LookupsUOW() As UnitOfWork

	''' <summary>
	''' Assigned only in LoadClient when a client is found. LoadContacts, LoadAppointment and
	''' CanEditClientPractitioner dereference it.
	''' </summary>
	Public Property ClientPermissions() As ClientPermissions

	''' <summary>
	''' An empty GUID only clears the view's client and returns. Permissions, folder and units of
	''' work are left as they were.
	''' </summary>
	Public Sub LoadClient(ByVal ClientGUID As Guid)

		If ClientGUID = Guid.Empty Then
			_theClient = Nothing
			_view.Client = _theClient

			Exit Sub
		End If

		' Drops cached per-client data so the previous client's appointments, segments or folder
		' are not reused.
		_ClientAppointments_Past = Nothing
		_ClientSegments = Nothing
		_clientFolder = Nothing

		InitNewClientDetailsUOW()
		' False rebuilds only the lists bound to the new ClientDetailsUOW, so the client can
		' reference them from the same session.
		LoadLookups(False)

		_clientGUID = ClientGUID

		_theClient = ClientDetailsUOW.FindObject(Of Client)(Client.Fields.ClientGUID = ClientGUID)

		If Not IsNothing(_theClient) Then
			' With DeleteObjectOnRemove, removing an item from any of these child collections
			' deletes that object on commit instead of just unlinking it.
			_theClient.ClientMedicalConditions.DeleteObjectOnRemove = True
			_theClient.ClientMedications.DeleteObjectOnRemove = True
			_theClient.ClientSupplements.DeleteObjectOnRemove = True
			_theClient.Emails.DeleteObjectOnRemove = True
			_theClient.Addresses.DeleteObjectOnRemove = True
			_theClient.Phones.DeleteObjectOnRemove = True
			_theClient.Referrals.DeleteObjectOnRemove = True
			_theClient.Task.DeleteObjectOnRemove = True
			_theClient.Segments.DeleteObjectOnRemove = True
			_theClient.ClientAccess.DeleteObjectOnRemove = True
			_theClient.ClientHistory.DeleteObjectOnRemove = True
		End If

		If Not IsNothing(_theClient) Then
			' Permissions are recalculated from the client on every load. The view receives the
			' client and its cancellation count before the visibility fields are copied.
			ClientPermissions = New ClientPermissions
			ClientPermissions.Load(_theClient)
			_view.Client = _theClient
			_view.CancellationQty = _theClient.CancellationQty
			ClientDemographicsVisibility = ClientPermissions.Demographics
			ClientHistoryVisibility = ClientPermissions.History
			ConsultationVisibility = ClientPermissions.Consultations

			' Comparing an enum with Nothing compares it with zero, so the history block runs for
			' any non-zero history visibility.
			If ClientHistoryVisibility <> Nothing Then
				' Makes sure the client has a history record and commits it at once, so the view
				' binds to a stored record.
				If _theClient.ClientHistory.Count = 0 Then
					Dim ch As New ClientHistory(ClientDetailsUOW)
					ch.Client = _theClient
					_theClient.ClientHistory.Add(ch)
					ClientDetailsUOW.CommitChanges()
				End If
				_view.ClientHistory = _theClient.ClientHistory
			End If
			' Runs only when a client was found, because LoadContacts needs the ClientPermissions
			' and _clientGUID set above.
			LoadContacts()
		End If
	End Sub

	''' <summary>
	''' Returns False and leaves the view untouched when the user sees only their own consultations
	''' and access to this appointment is denied. Otherwise it shows the appointment's
	''' consultations, creating and committing one if none exist.
	''' </summary>
	Public Function LoadAppointment() As Boolean
		Dim AppointmentGUID As Guid = _view.AppointmentGUID
		If ConsultationVisibility = ClientPermissions.ClientConsultationVisibility.ViewEditOwn Or
			ConsultationVisibility = ClientPermissions.ClientConsultationVisibility.ViewOwn Then
			If ClientPermissions.CanAccessConsultationNotesForAppointment(_view.ClientGUID, AppointmentGUID) = False Then
				Return False
			End If
		End If
		' A new unit of work on each call means uncommitted edits to an earlier appointment's
		' consultations are not carried over.
		ConsultationsUOW = New UOWBPA(XpoDefault.DataLayer)
		_consultation = New XPCollection(Of Consultation)(ConsultationsUOW, Consultation.Fields.AppointmentGUID = AppointmentGUID)
		If _consultation.Count = 0 Then
			' With an empty appointment GUID no consultation is created, and the view gets the
			' empty collection.
			If Not Guid.Empty.Equals(AppointmentGUID) Then
				Dim newConsultation As New Consultation(ConsultationsUOW)
				newConsultation.AppointmentGUID = AppointmentGUID
				_consultation.Add(newConsultation)
				ConsultationsUOW.CommitChanges()
			End If
		End If

		_view.Consultation = _consultation
		' Runs after ConsultationsUOW is set, because the previous-consultation query uses it.
		LoadMostRecentAppt()

		Return True
	End Function

	''' <summary>
	''' Searches the client's appointments from the highest index down for the open one, then treats
	''' the next higher index as the previous appointment. With exactly one appointment nothing
	''' happens, and the view's previous appointment is left unchanged. Example: five appointments,
	''' open one at index 2, ViewOwn, index 3 by another practitioner and index 4 by the current
	''' user gives j = 2, so index 4 is used. If index 4 also belonged to someone else,
	''' Appointments(5) would throw and the catch clears the view.
	''' </summary>
	Private Sub LoadMostRecentAppt()

		Dim appointmentsCount As Integer = _view.Client.Appointments.Count
		Dim recentAppointmentGuid As Guid

		Dim AppointmentGUID As Guid = _view.AppointmentGUID

		If appointmentsCount <> 1 Then

			' Find the appointment which was before the one which is currently open and set the
			' most recent consultation page with that data
			For i As Integer = appointmentsCount - 1 To 0 Step -1
				If _view.Client.Appointments(i).AppointmentGUID = AppointmentGUID Then
					Try
						If ConsultationVisibility = ClientPermissions.ClientConsultationVisibility.ViewEditOwn Or
							ConsultationVisibility = ClientPermissions.ClientConsultationVisibility.ViewOwn Then
							Dim j As Integer = 1
							' Skips appointments of other practitioners until one by the current
							' user is found; running past the end throws and is handled by the
							' Catch.
							Do Until _view.Client.Appointments(i + j).PractitionerID.Equals(PermissionsManager.CurrentUser.UserID)
								j += 1
							Loop
							recentAppointmentGuid = _view.Client.Appointments(i + j).AppointmentGUID
						Else
							recentAppointmentGuid = _view.Client.Appointments(i + 1).AppointmentGUID
						End If
					Catch
						'An error occured most probably becasue the appointment guid is empty. Exit this method
						_view.MostPreviousAppointment = Nothing
						Exit Sub
					End Try

					' Stops at the first match. If the open GUID is never found,
					' recentAppointmentGuid stays Guid.Empty for the query below.
					Exit For
				End If
			Next

			'most recent consultation
			_mostPreviousConsultation = New XPCollection(Of Consultation)(ConsultationsUOW, Consultation.Fields.AppointmentGUID = recentAppointmentGuid)

			' Make sure consultation actually returned something. If not there is no previous appointment
			' so make most previous consultation page empty

			If _mostPreviousConsultation.Count > 0 Then
				_view.MostPreviousAppointment = _mostPreviousConsultation
			Else
				_view.MostPreviousAppointment = Nothing
			End If
		End If
	End Sub

	''' <summary>
	''' Shared, so it needs no loaded client; it returns the consultation items view data.
	''' </summary>
	Public Shared Function GetConsultationItems() As XPDataView
		Return vwConsultationItems.GetData
	End Function


	''' <summary>
	''' Document visibility picks the filter: letters go to Contacts_Docs and all other contact
	''' types to Contacts_Other. Own-only users also see contacts whose OwnerID is 0 or null. Any
	''' other level leaves both collections as Nothing. A new unit of work on each call drops
	''' uncommitted contact edits.
	''' </summary>
	Public Sub LoadContacts()
		''create new UOW 
		_ContactsUOW = New UOWBPA(XpoDefault.DataLayer)
		Select Case ClientPermissions.Documents
			Case ClientPermissions.ClientDocumentVisibility.ViewListOpenEditAll, ClientPermissions.ClientDocumentVisibility.ViewListAdd

				Contacts_Docs = New XPCollection(Of Contacts)(_ContactsUOW, Contacts.Fields.ContactTypes.ContactTypeID = ApplicationEnums.ContactType.Letter And Contacts.Fields.Client.ClientGUID = _clientGUID)

				Contacts_Other = New XPCollection(Of Contacts)(_ContactsUOW, Contacts.Fields.ContactTypes.ContactTypeID <> ApplicationEnums.ContactType.Letter And Contacts.Fields.Client.ClientGUID = _clientGUID)
			Case ClientPermissions.ClientDocumentVisibility.ViewListOpenEditOwn
				' The owner condition is wrapped in parentheses so its Or terms apply only after
				' the type and client conditions are met.
				Contacts_Docs = New XPCollection(Of Contacts)(_ContactsUOW, Contacts.Fields.ContactTypes.ContactTypeID = ApplicationEnums.ContactType.Letter And Contacts.Fields.Client.ClientGUID = _clientGUID And (Contacts.Fields.OwnerID = PermissionsManager.CurrentUser.UserID Or Contacts.Fields.OwnerID = 0 Or Contacts.Fields.OwnerID.IsNull))

				Contacts_Other = New XPCollection(Of Contacts)(_ContactsUOW, Contacts.Fields.ContactTypes.ContactTypeID <> ApplicationEnums.ContactType.Letter And Contacts.Fields.Client.ClientGUID = _clientGUID And (Contacts.Fields.OwnerID = PermissionsManager.CurrentUser.UserID Or Contacts.Fields.OwnerID = 0 Or Contacts.Fields.OwnerID.IsNull))
			Case Else
				Contacts_Docs = Nothing
				Contacts_Other = Nothing
		End Select

		' Contacts_Docs and Contacts_Other already write through to the view, so these lines pass
		' the view its own values again.
		_view.Contacts_Docs = Contacts_Docs
		_view.Contacts_Other = Contacts_Other


	End Sub

	''' <summary>
	''' Removes the client's dependent rows with direct SQL, keeps the client row, sets it to
	''' NotApplicable and commits that change.
	''' </summary>
	Public Sub DeleteClient()
		'at the moment we will keep the client record however we will change it to entry type of not applicable so it doesn't get searched in a client search

		_theClient.ClientAccess.Reload()
		' Reminders go first because their subquery selects appointment GUIDs from Appointments,
		' which the next statement deletes.
		ClientDetailsUOW.ExecuteNonQuery("DELETE FROM AppointmentReminder WHERE AppointmentGUID IN (SELECT AppointmentGUID FROM Appointments WHERE ClientGUID = '" & _theClient.ClientGUID.ToString & "')")
		ClientDetailsUOW.ExecuteNonQuery("DELETE FROM Appointments WHERE ClientGUID = '" & _theClient.ClientGUID.ToString & "'")

		' Other clients referred by this one are pointed at Guid.Empty instead of this client's
		' GUID.
		ClientDetailsUOW.ExecuteNonQuery("UPDATE Client SET ReferredByClient = '" & Guid.Empty.ToString & "' WHERE ReferredByClient = '" & _theClient.ClientGUID.ToString & "'")

		ClientDetailsUOW.ExecuteNonQuery("DELETE FROM Task WHERE Client = '" & _theClient.ClientGUID.ToString & "'")
		ClientDetailsUOW.ExecuteNonQuery("DELETE FROM Contacts WHERE ClientGuid = '" & _theClient.ClientGUID.ToString & "'")
		ClientDetailsUOW.ExecuteNonQuery("DELETE FROM ClientHistory WHERE ClientGuid = '" & _theClient.ClientGUID.ToString & "'")
		ClientDetailsUOW.ExecuteNonQuery("DELETE FROM ClientAccess WHERE ClientGuid = '" & _theClient.ClientGUID.ToString & "'")
		ClientDetailsUOW.ExecuteNonQuery("DELETE FROM WaitingList WHERE ClientGuid = '" & _theClient.ClientGUID.ToString & "'")
		ClientDetailsUOW.ExecuteNonQuery("DELETE FROM Referral WHERE ClientGuid = '" & _theClient.ClientGUID.ToString & "'")

		' This entry type is the only change made through the client object, so CommitChanges
		' saves just that edit plus any pending ones in ClientDetailsUOW.
		_theClient.ClientEntryTypeID = ClientEntryType.NotApplicable

		ClientDetailsUOW.CommitChanges()
	End Sub

       ''' <summary>
       ''' The folder is created on first use from the current _clientGUID and reused by later
       ''' image and location calls until another client is loaded.
       ''' </summary>
       Public Function LoadClientImage() As Image

           If IsNothing(_clientFolder) Then
               _clientFolder = New ClientFolder(_clientGUID)
           End If
           Return _clientFolder.LoadClientImage

       End Function

       Public Sub DeleteClientImage(Online As Boolean)
           If IsNothing(_clientFolder) Then
               _clientFolder = New ClientFolder(_clientGUID)
           End If
           _clientFolder.DeleteClientImage()
       End Sub

       ''' <summary>
       ''' Returns whatever path ClientFolder produces for the resized image.
       ''' </summary>
       Public Function ResizeClientImage(imgLocation As String) As String
           If IsNothing(_clientFolder) Then
               _clientFolder = New ClientFolder(_clientGUID)
           End If
           Return _clientFolder.ResizeClientImage(imgLocation)
       End Function

       ''' <summary>
       ''' Returns 0 when the commit succeeds and -1 on any exception, so callers only ever see the
       ''' code and not the error.
       ''' </summary>
       Public Function SaveClient() As Integer
           Try
               ClientDetailsUOW.CommitChanges()
               Return 0
           Catch ex As Exception
               Return -1
           End Try
       End Function


       ''' <summary>
       ''' Uses the same 0 / -1 convention as SaveClient, applied to the unit of work from the last
       ''' LoadAppointment.
       ''' </summary>
       Public Function SaveConsultation() As Integer
           Try
               ConsultationsUOW.CommitChanges()
               Return 0
           Catch ex As Exception
               Return -1
           End Try
       End Function

       ''' <summary>
       ''' Unlike the other save methods, this one passes exceptions to the caller instead of
       ''' returning -1.
       ''' </summary>
       Public Function SaveContacts() As Integer

		Try
			_ContactsUOW.CommitChanges()
			Return 0
		Catch ex As Exception
			Throw ex
		End Try
	End Function

	''' <summary>
	''' Replacing LookupsUOW drops pending lookup edits and cached lookup objects before every list
	''' is rebuilt and rebound.
	''' </summary>
	Public Sub ReloadLookups()
		LookupsUOW = New UnitOfWork(XpoDefault.DataLayer)
		LoadLookups(True)
	End Sub

	''' <summary>
	''' LoadAll rebuilds the lists held in LookupsUOW and rebinds them to the view. The task
	''' template, practitioner and segment lists are rebuilt every time from the current
	''' ClientDetailsUOW, because that unit of work changes with each client.
	''' </summary>
	Private Sub LoadLookups(ByVal LoadAll As Boolean)


		If LoadAll Then
			_AddressTypeModel = New XPCollection(Of AddressType)(LookupsUOW, Nothing, New SortProperty("AddressType_", SortingDirection.Ascending))
			_PhoneTypeModel = New XPCollection(Of PhoneType)(LookupsUOW, Nothing, New SortProperty("PhoneType_", SortingDirection.Ascending))
			' Health funds are limited to enabled, non-system entries, and payment types below to
			' enabled ones; the other lists are unfiltered.
			_HealthFundModel = New XPCollection(Of HealthFund)(LookupsUOW, CriteriaOperator.Parse("System = False AND Enabled = True"), New SortProperty("HealthFund_", SortingDirection.Ascending))
			_TitleModel = New XPCollection(Of Titles)(LookupsUOW, Nothing, New SortProperty(Titles.Fields.Title.PropertyName, SortingDirection.Ascending))
			_PostcodeModel = New XPCollection(Of Postcode)(LookupsUOW, Nothing, New SortProperty(Postcode.Fields.Suburb, SortingDirection.Ascending))
			_ReferrersModel = New XPCollection(Of Referrers)(LookupsUOW, Nothing, New SortProperty(Referrers.Fields.ReferrerFullName.PropertyName, SortingDirection.Ascending))
			_PaymentTypeModel = New XPCollection(Of PaymentTypes)(LookupsUOW, CriteriaOperator.Parse("Enabled = True"), New SortProperty(PaymentTypes.Fields.PaymentType.PropertyName, SortingDirection.Ascending))
			_InsuranceTypeModel = New XPCollection(Of InsuranceType)(LookupsUOW, Nothing, New SortProperty(InsuranceType.Fields.InsuranceType_.PropertyName, SortingDirection.Ascending))
			_BenefitTypeModel = New XPCollection(Of BenefitType)(LookupsUOW, Nothing, New SortProperty(BenefitType.Fields.BenefitType_.PropertyName, SortingDirection.Ascending))
			_ReferralReasonModel = New XPCollection(Of ReferralReason)(LookupsUOW, Nothing, New SortProperty(ReferralReason.Fields.ReferralReason_.PropertyName, SortingDirection.Ascending))
			_SupplementsModel = New XPCollection(Of Supplements)(LookupsUOW, Nothing, New SortProperty(Supplements.Fields.SupplementDescription.PropertyName, SortingDirection.Ascending))
			_MedicalConditionModel = New XPCollection(Of MedicalConditions)(LookupsUOW, Nothing, New SortProperty(MedicalConditions.Fields.MedicalConditionDescription.PropertyName, SortingDirection.Ascending))
			_medicationsModel = New XPCollection(Of Medications)(LookupsUOW, Nothing, New SortProperty(Medications.Fields.Medication.PropertyName, SortingDirection.Ascending))
			_occupationsModel = New XPCollection(Of Occupations)(LookupsUOW, Nothing, New SortProperty(Occupations.Fields.Occupation.PropertyName, SortingDirection.Ascending))
			_contactTypesModel = New XPCollection(Of ContactTypes)(LookupsUOW, Nothing, New SortProperty(ContactTypes.Fields.ContactType.PropertyName, SortingDirection.Ascending))
			_ethnicityModel = New XPCollection(Of Ethnicity)(LookupsUOW, Nothing, New SortProperty(Ethnicity.Fields.Ethnicity_.PropertyName, SortingDirection.Ascending))
			' Only clients marked as ThirdParty are offered, sorted by first and last name.
			_thirdPartyModel = New XPCollection(Of Client)(LookupsUOW, Client.Fields.ClientEntryTypeID = ClientEntryType.ThirdParty, New SortProperty(Client.Fields.ClientFirstLastName.PropertyName, SortingDirection.Ascending))
			_maritalStatusModel = New XPCollection(Of MaritalStatus)(LookupsUOW, Nothing, New SortProperty(MaritalStatus.Fields.MaritalStatus_.PropertyName, SortingDirection.Ascending))

			_view.HealthFundList = _HealthFundModel
			_view.PhoneTypeList = _PhoneTypeModel
			_view.PostcodeList = _PostcodeModel
			_view.ReferrerList = _ReferrersModel
			_view.AddressTypeList = _AddressTypeModel
			_view.PaymentTypeList = _PaymentTypeModel
			_view.TitleList = _TitleModel
			_view.InsuranceTypeList = _InsuranceTypeModel
			_view.ReferralReasonList = _ReferralReasonModel
			_view.BenefitTypeList = _BenefitTypeModel
			_view.MedicalConditionList = _MedicalConditionModel
			_view.SupplementList = _SupplementsModel
			_view.MedicationsList = _medicationsModel
			_view.OccupationsList = _occupationsModel
			_view.ContactTypesList = _contactTypesModel
			_view.EthnicityList = _ethnicityModel
			_view.ThirdPartyList = _thirdPartyModel
			_view.MaritalStatusList = _maritalStatusModel
		End If

		_taskTemplateModel = New XPCollection(Of TaskTemplate)(Me.ClientDetailsUOW)
		' Practitioners are limited to enabled users, sorted by first and last name.
		_PractitionerModel = New XPCollection(Of Users)(ClientDetailsUOW, CriteriaOperator.Parse("[UserEnabled] = 1"), New SortProperty("UserFirstLastName", SortingDirection.Ascending))
		_segmentModel = New XPCollection(Of Segment)(Me.ClientDetailsUOW, Nothing, New SortProperty("SegmentName", SortingDirection.Ascending))

		_view.TaskTemplateLookUpList = _taskTemplateModel
		_view.PractitionerList = _PractitionerModel
		_view.SegmentList = _segmentModel

	End Sub

	''' <summary>
	''' Commits edits made through the lists held in LookupsUOW only.
	''' </summary>
	Public Sub UpdateLookups()
		LookupsUOW.CommitChanges()
	End Sub

	''' <summary>
	''' Reads referrers through a separate unit of work, so changes saved elsewhere appear. This
	''' list is no longer in LookupsUOW, so UpdateLookups does not commit edits made to it.
	''' </summary>
	Public Sub UpdateReferrers()
		Dim NewUOWLookups As New UnitOfWork(XpoDefault.DataLayer)
		_ReferrersModel = New XPCollection(Of Referrers)(NewUOWLookups, Nothing, New SortProperty(Referrers.Fields.ReferrerFullName.PropertyName, SortingDirection.Ascending))

		_view.ReferrerList = _ReferrersModel
	End Sub

	''' <summary>
	''' Copies the client's SMS, email and phone reminder choices onto every appointment dated today
	''' or later that is not cancelled, committing after each one. It returns those dates one per
	''' line. Example: appointments yesterday, today and next week, with next week's cancelled,
	''' update only today's and return one line. No match returns an empty string.
	''' </summary>
	Public Function UpdateReminders() As String
		Dim NewUOW As New UnitOfWork(XpoDefault.DataLayer)
		Dim appts As XPCollection(Of Appointments) = New XPCollection(Of Appointments)(NewUOW, Appointments.Fields.Client.ClientGUID = _clientGUID)
		Dim apptMessage As String = String.Empty
		For Each appt In appts
			If appt.AppointmentDate >= Today AndAlso appt.AppointmentCancelled = False Then
				apptMessage = apptMessage & appt.AppointmentDate.ToShortDateString & vbNewLine

				Dim appointmentReminder As AppointmentReminder
				' Both Nothing and an empty collection lead to a new reminder; otherwise only the
				' first existing reminder is updated.
				If IsNothing(appt.AppointmentReminder) OrElse appt.AppointmentReminder.Count = 0 Then
					appointmentReminder = New AppointmentReminder(NewUOW)
					appointmentReminder.Appointment = appt
				Else
					appointmentReminder = appt.AppointmentReminder(0)
				End If
				appointmentReminder.AppointmentSMSReminder = _view.Client.SMS_Reminder
				appointmentReminder.AppointmentEmailReminder = _view.Client.Email_Reminder
				appointmentReminder.AppointmentPhoneReminder = _view.Client.Phone_Reminder
				NewUOW.CommitChanges()
			End If
		Next
		Return apptMessage
	End Function

	''' <summary>
	''' Stores nothing itself; both accessors read and write the view's collection directly.
	''' </summary>
	Public Property Contacts_Docs As XPCollection(Of Contacts)
		Get
			Return _view.Contacts_Docs
		End Get
		Set(value As XPCollection(Of Contacts))
			_view.Contacts_Docs = value
		End Set
	End Property

	Public Property Contacts_Other As XPCollection(Of Contacts)
		Get
			Return _view.Contacts_Other
		End Get
		Set(value As XPCollection(Of Contacts))
			_view.Contacts_Other = value
		End Set
	End Property

	''' <summary>
	''' Builds the client folder on demand, like the image methods, from the current _clientGUID.
	''' </summary>
	Public ReadOnly Property LocalSaveLocation As String
		Get
			If IsNothing(_clientFolder) Then
				_clientFolder = New ClientFolder(_clientGUID)
			End If
			Return _clientFolder.LocalSaveLocation
		End Get
	End Property

	Public ReadOnly Property NetworkSaveLocation As String
		Get
			If IsNothing(_clientFolder) Then
				_clientFolder = New ClientFolder(_clientGUID)
			End If
			Return _clientFolder.NetworkSaveLocation
		End Get
	End Property

	''' <summary>
	''' Builds the folder on demand and returns the image produced by ClientFolder for the given
	''' file.
	''' </summary>
	Public Function SaveClientImage(FilePath As String, Online As Boolean) As Image
           If IsNothing(_clientFolder) Then
               _clientFolder = New ClientFolder(_clientGUID)
           End If
           Return _clientFolder.SaveClientImage(FilePath, Online)
       End Function


       ''' <summary>
       ''' Clears the referral link on every appointment that points to this referral. The changes
       ''' are made in ClientDetailsUOW and reach the database when that unit of work is committed.
       ''' </summary>
       Public Sub RemoveAppointmentReferralLinks(ReferralGUID As Guid)
		Dim confirmedAppointments As XPCollection(Of Appointments) = New XPCollection(Of Appointments)(ClientDetailsUOW, CriteriaOperator.Parse("AppointmentReferralGUID = ?", ReferralGUID))
		For i As Integer = 0 To confirmedAppointments.Count - 1
			confirmedAppointments(i).AppointmentReferralGUID = Nothing
			confirmedAppointments(i).Save()
		Next
	End Sub

	''' <summary>
	''' Throws if no client has been loaded, because ClientPermissions is only assigned by
	''' LoadClient.
	''' </summary>
	Public ReadOnly Property CanEditClientPractitioner() As Boolean
		Get
			Return ClientPermissions.CanEditClientPractitioner
		End Get
	End Property

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
			End If
		End If
		' Set after the first call, so later calls skip the disposing branch.
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub
End Class
