' Loads all StateRegion records into an XPO collection on its own unit of work and gives it to the
' view; Update commits every pending change.
Imports vellaLix.UI.Presenters
Imports vellaLix.Data
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Public Class StateRegionPresenter

	#Region "Vars"
	Private _view As IStateRegion

	Public Property uOW() As UnitOfWork
		Get
			Return _uOW
		End Get
		Set(ByVal value As UnitOfWork)
			_uOW = value
		End Set
	End Property

	Public Property StateRegionList() As XPCollection(Of StateRegion)
		Get
			Return _StateRegionList
		End Get
		Set(ByVal value As XPCollection(Of StateRegion))
			_StateRegionList = value
		End Set
	End Property

	Private _uOW As UnitOfWork
	Private _StateRegionList As XPCollection(Of StateRegion)
	#End Region

	#Region "Constructor"
	Public Sub New(ByVal view As IStateRegion)
		_view = view
		Init()
	End Sub

	Private Sub Init()
		uOW = New UnitOfWork(XpoDefault.DataLayer, New IDisposable() {})
		StateRegionList = New XPCollection(Of StateRegion)(uOW)
		' Removing an item from the collection also marks that object for deletion in the unit of
		' work, so it is deleted on the next Update.
		StateRegionList.DeleteObjectOnRemove = True
		_view.StateRegionList = StateRegionList
	End Sub

	Public Sub Delete(ByVal deletedRecord As StateRegion)
		uOW.Delete(deletedRecord)
	End Sub

	Public Sub Update()
		uOW.CommitChanges()
	End Sub

	#End Region

End Class
