' Loads all cancellation reasons into an XPCollection on a new UnitOfWork and passes that
' collection to the view for editing. The view changes the presenter's own collection, so Update
' saves everything edited since construction in one commit.
Imports DevExpress.Xpo

Public Class CancellationReasonPresenter
    Dim _view As ICancellationReason

    Public Sub New(ByVal view As ICancellationReason)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New UnitOfWork(XpoDefault.DataLayer)
        CancelReasonList = New XPCollection(Of Data.CancellationReason)(uOW)
        _view.CancelReasonList = CancelReasonList
    End Sub

    Private _CancelReasonList As XPCollection(Of Data.CancellationReason)
    Public Property CancelReasonList() As XPCollection(Of Data.CancellationReason)
        Get
            Return _CancelReasonList
        End Get
        Set(ByVal value As XPCollection(Of Data.CancellationReason))
            _CancelReasonList = value
        End Set
    End Property

    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property


    Public Sub Update()
        ' Nothing reaches the database before this call, and edits made to CancelReasonList are
        ' pending until then.
        uOW.CommitChanges()
    End Sub
End Class
