' Reads a client's reminder flags, deceased flag, case-closed flag and default consultation type
' once, at construction, into plain properties. Database nulls become False or an empty GUID.
' Setting a property changes only this object and writes nothing back to the client.
Imports vellaLix.Data

Public Class uGetClientPreferences
       Private _defaultConsultationTypeGUID As System.Guid

	''' <summary>
	''' The GUID must identify an existing client: an unknown key leaves the looked-up client
	''' Nothing, and the first field read then throws.
	''' </summary>
	Sub New(ClientGUID As System.Guid)
		GetClientPrefs(ClientGUID)
	End Sub

	Private _smsReminder As Boolean
	Public Property SMSReminder() As Boolean
		Get
			Return _smsReminder
		End Get
		Set(ByVal Value As Boolean)
			_smsReminder = Value
		End Set
	End Property

       Private _emailReminder As Boolean
	Public Property EMailReminder() As Boolean
		Get
			Return _emailReminder
		End Get
		Set(ByVal Value As Boolean)
			_emailReminder = Value
		End Set
	End Property

       Private _phoneReminder As Boolean
	Public Property PhoneReminder() As Boolean
		Get
			Return _phoneReminder
		End Get
		Set(ByVal Value As Boolean)
			_phoneReminder = Value
		End Set
       End Property

       Private _deceased As Boolean
       Public Property Deceased() As Boolean
           Get
               Return _deceased
           End Get
           Set(ByVal Value As Boolean)
               _deceased = Value
           End Set
       End Property

       Private _caseClosed As Boolean
       ''' <summary>
       ''' CaseClosed is loaded from the client's ClientCustomCheck1 field.
       ''' </summary>
       Public Property CaseClosed() As Boolean
           Get
               Return _caseClosed
           End Get
           Set(ByVal Value As Boolean)
               _caseClosed = Value
           End Set
       End Property
       Public Property DefaultConsultationTypeGUID() As System.Guid
           Get
               Return _defaultConsultationTypeGUID
           End Get
           Set(value As System.Guid)
               _defaultConsultationTypeGUID = value
           End Set
       End Property
       Private Sub GetClientPrefs(ClientGUID As System.Guid)
           ' A separate UnitOfWork is opened just for this lookup, so edits still pending in other
           ' sessions are not seen.
           Dim uow As New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
           Dim selectedClient As Client = uow.GetObjectByKey(Of Client)(ClientGUID)
           ' Each field is checked with IsDBNull before use, so a null column yields the False
           ' default.
           If IsDBNull(selectedClient.SMS_Reminder) Then
               _smsReminder = False
           Else
               _smsReminder = selectedClient.SMS_Reminder
           End If
           If IsDBNull(selectedClient.Email_Reminder) Then
               _emailReminder = False
           Else
               _emailReminder = selectedClient.Email_Reminder
           End If
           If IsDBNull(selectedClient.Phone_Reminder) Then
               _phoneReminder = False
           Else
               _phoneReminder = selectedClient.Phone_Reminder
           End If

           If IsDBNull(selectedClient.Deceased) Then
               _deceased = False
           Else
               _deceased = selectedClient.Deceased
           End If

           If IsDBNull(selectedClient.ClientCustomCheck1) Then
               _caseClosed = False
           Else
               _caseClosed = selectedClient.ClientCustomCheck1
           End If
           If IsDBNull(selectedClient.DefaultConsultationTypeGUID) Then
               ' Assigning Nothing to a Guid gives Guid.Empty, which callers see when no default
               ' consultation type is stored.
               DefaultConsultationTypeGUID = Nothing
           Else
               DefaultConsultationTypeGUID = selectedClient.DefaultConsultationTypeGUID
           End If
       End Sub
End Class
