' Loads all Holiday records into an XPO collection on its own unit of work and gives that
' collection to the view. Delete marks a record for removal, and Update commits all pending edits
' and deletes together.
Imports vellaLix.UI.Presenters
Imports vellaLix.Data
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Public Class HolidayPresenter

	#Region "Vars"
	Private _view As IHoliday

	Private _uOW As UnitOfWork
	Private _HolidayList As XPCollection(Of Holiday)
	#End Region

	Public Property uOW() As UnitOfWork
		Get
			Return _uOW
		End Get
		Set(ByVal value As UnitOfWork)
			_uOW = value
		End Set
	End Property

#Region "Constructor"
	Public Sub New(ByVal view As IHoliday)
		_view = view
		Init()
	End Sub

	Private Sub Init()
		uOW = New UnitOfWork(XpoDefault.DataLayer, New IDisposable() {})
		HolidayList = New XPCollection(Of Holiday)(uOW)
		_view.HolidayList = HolidayList

	End Sub

	Public Sub Delete(ByVal deletedRecord As Holiday)
		' Only marks the object in the unit of work; nothing is removed from the database until
		' Update runs.
		uOW.Delete(deletedRecord)
	End Sub

	Public Sub Update()
		uOW.CommitChanges()
	End Sub

#End Region

#Region "Methods"
#End Region

#Region "Properties"

	Public Property HolidayList() As XPCollection(Of Holiday)
		Get
			Return _HolidayList
		End Get
		Set(ByVal value As XPCollection(Of Holiday))
			_HolidayList = value
		End Set
	End Property


#End Region

End Class
