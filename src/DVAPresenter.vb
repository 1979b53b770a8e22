' Presenter that loads every DVAAlliedHealthItems record into a new unit of work and hands the
' collection to the IDVA view.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Class DVAPresenter

    Private _view As IDVA
    Private _uOW As UnitOfWork
    Private _DVAList As XPCollection(Of DVAAlliedHealthItems)

    Public Sub New(view As IDVA)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        _uOW = New UnitOfWork
        ' The view's list is cleared first, so it drops any previously bound collection before the
        ' new one is assigned.
        _view.DVAList = Nothing
        DVAList = New XPCollection(Of DVAAlliedHealthItems)(_uOW)
        _view.DVAList = DVAList
    End Sub

    Public Property DVAList As XPCollection(Of DVAAlliedHealthItems)
        Get
            Return _DVAList
        End Get
        Set(value As XPCollection(Of DVAAlliedHealthItems))
            _DVAList = value
        End Set
    End Property

End Class
