' Loads all Segment records into one XPO collection on its own unit of work and gives it to the
' view. The view can then delete records, check for uncommitted work and commit it.
Imports DevExpress.Xpo
Imports vellaLix.Data
Imports DevExpress.Data.Filtering

Public Class SegmentPresenter

#Region "Variables"

	Private _view As ISegment

	Private _segmentList As XPCollection(Of Segment)
	Private _uow As UnitOfWork
#End Region

#Region "Properties"

	Public Property SegmentList() As XPCollection(Of Segment)
		Get
			Return _segmentList
		End Get
		Set(ByVal value As XPCollection(Of Segment))
			_segmentList = value
		End Set
	End Property

#End Region

#Region "Constructor"

	Public Sub New(ByVal view As ISegment)
		_uow = New UnitOfWork(XpoDefault.DataLayer, New IDisposable() {})
		_view = view
		Init()
	End Sub


#End Region

#Region "Methods"

	Private Sub Init()
		_segmentList = New XPCollection(Of Segment)(_uow)
		_view.SegmentList = _segmentList
	End Sub

	Public Function HasChanges() As Boolean
		' Counts the objects queued for saving or deleting in the unit of work; both queues are
		' cleared once Update commits.
		If _uow.GetObjectsToSave.Count > 0 OrElse _uow.GetObjectsToDelete.Count > 0 Then
			Return True
		Else
			Return False
		End If

	End Function

	Public Sub Delete(ByVal deletedRecord As Segment)
		_uow.Delete(deletedRecord)
	End Sub

	Public Sub Update()
		_uow.CommitChanges()
	End Sub


#End Region

End Class
