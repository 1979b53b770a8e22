' Gives the view a TaskTemplate collection backed by a UnitOfWork, reports whether saves or
' deletes are pending, and queues deletions and commits through that same unit. The constructor
' only creates the unit, so Load must run before the view receives any list.
Imports DevExpress.Xpo
Imports vellaLix.Data


Public Class TaskTemplatePresenter
    Private _view As ITaskTemplate

    Private _uow As UnitOfWork
    Public Sub New(ByVal view As ITaskTemplate)

        _uow = New UnitOfWork(XpoDefault.DataLayer)

        _view = view

    End Sub

    Public Sub Load()
        _TaskList = New XPCollection(Of TaskTemplate)(_uow)
        _view.TaskTemplateList = _TaskList

    End Sub
    Private _TaskList As XPCollection(Of TaskTemplate)

    Public Property TaskList() As XPCollection(Of TaskTemplate)
        Get
            Return _TaskList
        End Get
        Set(ByVal value As XPCollection(Of TaskTemplate))
            _TaskList = value
        End Set
    End Property

    Public Function HasChanges() As Boolean
        ' True when the unit holds any object queued for saving or deletion; for example, one
        ' edited row gives a save count of 1.
        If _uow.GetObjectsToSave.Count > 0 OrElse _uow.GetObjectsToDelete.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub Delete(ByVal deletedRecord As TaskTemplate)
        _uow.Delete(deletedRecord)

    End Sub

    Public Sub Update()
        ' Commits every pending save and deletion, after which HasChanges returns False until new
        ' edits are made.
        _uow.CommitChanges()


    End Sub

End Class
