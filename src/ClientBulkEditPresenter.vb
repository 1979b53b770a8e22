' Lets a view edit many Client records at once through an XPO unit of work, then copies each
' client's reminder choices onto the reminders of their upcoming appointments. The constructor
' creates the unit of work before Init loads the health fund lookup list into it. GetClientList
' builds the client collection from a criteria string, optionally on a fresh unit of work. Update
' first commits the XPO changes and then runs one SQL update for each client in the view's list.
Imports vellaLix.UI.Presenters
Imports vellaLix.Data
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Public Class ClientBulkEditPresenter

	#Region "Vars"
	Private _view As IClientBulkEdit

	Private _ListCriteria As String
	Public Property ListCriteria() As String
		Get
			Return _ListCriteria
		End Get
		Set(ByVal value As String)
			_ListCriteria = value
		End Set
	End Property
	Private _ClientBulkEditList As XPCollection(Of Client)
	Private _uOW As UnitOfWork
	#End Region

	#Region "Constructor"
	Public Sub New(ByVal view As IClientBulkEdit)
		uOW = New UnitOfWork(XpoDefault.DataLayer, New IDisposable() {})
		_view = view
		Init()
	End Sub

	Public Sub GetClientList()
		GetClientList(ListCriteria)
	End Sub
	Public Sub GetClientList(ByVal criteria As String, Optional ByVal HardRefreshClientList As Boolean = False)
		If HardRefreshClientList Then
			' A fresh unit of work drops objects cached or changed in the old one, so the new list
			' reloads from the database; the health fund list built in Init stays on the old unit
			' of work.
			_uOW = New UnitOfWork(XpoDefault.DataLayer, New IDisposable() {})
		End If
		_view.ClientBulkEditList = New XPCollection(Of Client)(_uOW, CriteriaOperator.Parse(criteria))

	End Sub

	Private Sub GetHealthFundList()
		_view.HealthFundList = New XPCollection(Of HealthFund)(_uOW, Nothing, New SortProperty(HealthFund.Fields.HealthFund_.PropertyName, DevExpress.Xpo.DB.SortingDirection.Ascending))
	End Sub


	Private Sub Init()
		GetHealthFundList()
	End Sub

	Public Sub Delete(ByVal deletedRecord As Client)
		uOW.Delete(deletedRecord)
	End Sub

	Public Sub Update()
		' Committed first so that the SQL below reads the reminder flags just saved for each
		' client.
		uOW.CommitChanges()

		' The connection is closed with the command, also when an update fails partway.
		Using dbCmd As IDbCommand = MPLicense.Config.getDBCommand, dbConn As IDbConnection = dbCmd.Connection
			With dbCmd
				If .Connection.State <> ConnectionState.Open Then
					.Connection.Open()
				End If
				For Each clnt As Client In _view.ClientBulkEditList
					' Changes only reminders for this client's appointments dated after the start
					' of today; earlier appointments keep their reminder settings.
					.CommandText = String.Format("UPDATE AppointmentReminder SET AppointmentPhoneReminder = Client.Phone_Reminder, AppointmentSMSReminder = Client.SMS_Reminder, AppointmentEmailReminder = Client.Email_Reminder FROM Client  INNER JOIN Appointments ON Appointments.ClientGUID = Client.ClientGUID  WHERE appointments.ClientGUID = '{0}' AND AppointmentReminder.AppointmentGUID IN (select AppointmentGUID from Appointments where ClientGUID = '{0}' and AppointmentDate > DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE())))", clnt.ClientGUID)
					.ExecuteNonQuery()
				Next
			End With
		End Using

	End Sub
	#End Region

#Region "Methods"
#End Region

#Region "Properties"

	Public Property ClientBulkEditList() As XPCollection(Of Client)
		Get
			Return _ClientBulkEditList
		End Get
		Set(ByVal value As XPCollection(Of Client))
			_ClientBulkEditList = value
		End Set
	End Property

	Public Property uOW() As UnitOfWork
		Get
			Return _uOW
		End Get
		Set(ByVal value As UnitOfWork)
			_uOW = value
		End Set
	End Property


#End Region

End Class
