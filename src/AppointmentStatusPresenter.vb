' Loads all AppointmentStatus records into an XPO collection tied to one unit of work and hands
' that same collection to the view, so changes made through the view are held by the unit of work
' until Update commits them together.
Imports vellaLix.UI.Presenters
Imports vellaLix.Data
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Public Class AppointmentStatusPresenter

	#Region "Vars"
	Private _view As IAppointmentStatus

	Private _AppointmentStatusList As XPCollection(Of AppointmentStatus)
	Private _uOW As UnitOfWork
	#End Region

	#Region "Constructor"
	Public Sub New(ByVal view As IAppointmentStatus)
		_view = view
		Init()
	End Sub

	Private Sub Init()
		uOW = New UnitOfWork(XpoDefault.DataLayer, New IDisposable() {})
		' Built after the unit of work is assigned, because the collection reads and tracks its
		' objects through it.
		AppointmentStatusList = New XPCollection(Of AppointmentStatus)(uOW)
		_view.AppointmentStatusList = AppointmentStatusList
	End Sub
	#End Region

#Region "Methods"
#End Region

#Region "Properties"

	Public Property AppointmentStatusList() As XPCollection(Of AppointmentStatus)
		Get
			Return _AppointmentStatusList
		End Get
		Set(ByVal value As XPCollection(Of AppointmentStatus))
			_AppointmentStatusList = value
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

	Public Sub Update()
		uOW.CommitChanges()
	End Sub


#End Region

End Class
