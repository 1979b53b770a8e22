' Manages the links between clients and segments. It loads all client-segment rows, the permitted
' client list and the segment list, and hands them to the view. Deletes and edits are recorded in
' one unit of work that Update commits. GetSegmentClientList turns a segment selection string into
' a filtered, sorted client-segment collection on that same unit of work, and
' RefreshSegmentClientList pushes the result to the view. HasChanges lets the view ask whether
' anything is still uncommitted.
Imports DevExpress.Xpo
Imports vellaLix.Data
Imports DevExpress.Data.Filtering

Public Class ClientSegmentPresenter

#Region "Variables"

	Private _view As IClientSegment
	Private _clientSegmentList As XPCollection(Of ClientSegment)
	
	Private _clientList As ICollection(Of UserVisibleClientList)
	
	Private _segmentList As XPCollection(Of Segment)
	Private _uow As UnitOfWork
#End Region

#Region "Properties"

	Public Property ClientSegmentList() As XPCollection(Of ClientSegment)
		Get
			Return _clientSegmentList
		End Get
		Set(ByVal value As XPCollection(Of ClientSegment))
			_clientSegmentList = value
		End Set
	End Property

	Public Property ClientList() As ICollection(Of UserVisibleClientList)
		Get
			Return _clientList
		End Get
		Set(ByVal value As ICollection(Of UserVisibleClientList))
			_clientList = value

		End Set
	End Property

	Public Property SegmentList() As XPCollection(Of Segment)
		Get
			Return _segmentList
		End Get
		Set(ByVal value As XPCollection(Of Segment))
			_segmentList = value
		End Set
	End Property


	Public Property CurrentSession() As UnitOfWork
		Get
			Return _uow
		End Get
		Set(ByVal value As UnitOfWork)
			_uow = value
		End Set
	End Property


#End Region

#Region "Constructor"

	Public Sub New(ByVal view As IClientSegment)
		_uow = New UnitOfWork(XpoDefault.DataLayer, New IDisposable() {})

		_view = view
		Init()
	End Sub

#End Region

#Region "Methods"

	Private Sub Init()
		' Sorted by segment name and then by client name, the same order the filtered lists in
		' GetSegmentClientList use.
		_clientSegmentList = New XPCollection(Of ClientSegment)(_uow, Nothing, New SortProperty("Segment.SegmentName", DevExpress.Xpo.DB.SortingDirection.Ascending), New SortProperty("Client.ClientFirstLastName", DevExpress.Xpo.DB.SortingDirection.Ascending))

		_clientList = PermissionsManager.ClientList(False, False, False, False, False)

		_segmentList = New XPCollection(Of Segment)(_uow, Nothing, New SortProperty("SegmentName", DevExpress.Xpo.DB.SortingDirection.Ascending))

		_view.ClientSegmentList = _clientSegmentList
		_view.ClientList = _clientList
		_view.SegmentList = _segmentList

	End Sub

	''' <summary>
	''' The selection is "ALL" or "NONE" in any letter case, or a comma-separated list of segment
	''' names. For example, "Gold, Silver" splits into "Gold" and " Silver"; each part is trimmed
	''' and becomes a parameter, giving the criteria "(Segment.SegmentName = ?) OR
	''' (Segment.SegmentName = ?)" with the values Gold and Silver.
	''' </summary>
	Public Function GetSegmentClientList(ByVal selectedSegments As String) As XPCollection(Of ClientSegment)

		Dim segmentClientList As XPCollection(Of ClientSegment)

		If selectedSegments.ToUpper.Equals("ALL") Then
			segmentClientList = New XPCollection(Of ClientSegment)(_uow, Nothing, New SortProperty("Segment.SegmentName", DevExpress.Xpo.DB.SortingDirection.Ascending), New SortProperty("Client.ClientFirstLastName", DevExpress.Xpo.DB.SortingDirection.Ascending))

		Else
			If selectedSegments.ToUpper.Equals("NONE") Then
				' A criteria that is never true yields an empty collection rather than Nothing, so
				' the caller still gets a list.
				segmentClientList = New XPCollection(Of ClientSegment)(_uow, CriteriaOperator.Parse("1 = 0"))
			Else
				Dim segmentIDs As String() = selectedSegments.Split(",".ToCharArray)
				Dim segments As String = String.Empty
				Dim segmentValues As New List(Of Object)
				Dim seg As String

				For i As Integer = 0 To segmentIDs.Length - 1
					seg = segmentIDs(i).Trim
					segments &= "(Segment.SegmentName = ?)"
					segmentValues.Add(seg)
					' Adds OR between terms but not after the last one; a single name gives one
					' term with no OR.
					If i < segmentIDs.Length - 1 AndAlso segmentIDs.Length > 1 Then
						segments &= " OR "
					End If
				Next

				segmentClientList = New XPCollection(Of ClientSegment)(_uow, CriteriaOperator.Parse(segments, segmentValues.ToArray), New SortProperty("Segment.SegmentName", DevExpress.Xpo.DB.SortingDirection.Ascending), New SortProperty("Client.ClientFirstLastName", DevExpress.Xpo.DB.SortingDirection.Ascending))

			End If
		End If
		Return segmentClientList

	End Function

	Public Sub RefreshSegmentClientList(ByVal selectedSegments As String)
		_view.ClientSegmentList = GetSegmentClientList(selectedSegments)
	End Sub

	Public Function GetUnallocatedClientList() As XPView
		Return vwClientListWithNoSegments.GetList(False)
	End Function

	Public Function HasChanges() As Boolean

		' True when the unit of work holds any object waiting to be saved or deleted, that is,
		' edits or Delete calls that Update has not yet committed.
		If _uow.GetObjectsToSave.Count > 0 OrElse _uow.GetObjectsToDelete.Count > 0 Then
			Return True
		Else
			Return False
		End If

	End Function

	Public Sub Delete(ByVal deletedRecord As ClientSegment)
		_uow.Delete(deletedRecord)
	End Sub

	Public Sub Update()
		_uow.CommitChanges()
	End Sub


#End Region

End Class
