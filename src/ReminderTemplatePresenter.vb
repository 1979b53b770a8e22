' Presenter that loads all Templates records into a unit of work, hands the collection to the
' IReminderTemplate view and commits the view's edits through that same unit of work on Update.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Class ReminderTemplatePresenter

    Private _view As IReminderTemplate
    Private _ReminderTemplateList As XPCollection(Of Templates)
    Private _uOW As UnitOfWork

    Public Sub New(view As IReminderTemplate)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        ' uOW must be set before the collection is built, as both the collection and Update use
        ' it.
        uOW = New UnitOfWork
        ReminderTemplateList = New XPCollection(Of Templates)(uOW)
        _view.ReminderTemplateList = ReminderTemplateList
    End Sub

    Public Property ReminderTemplateList As XPCollection(Of Templates)
        Get
            Return _ReminderTemplateList
        End Get
        Set(value As XPCollection(Of Templates))
            _ReminderTemplateList = value
        End Set
    End Property

    Public Property uOW As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub Update()
        uOW.CommitChanges()
    End Sub

End Class
