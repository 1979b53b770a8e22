' Loads every Titles record into an editable collection for a titles view and commits the view's
' changes on Update. Init creates the unit of work before building the collection, which is bound
' to it. It then gives that same collection to the view, so edits land in that unit of work.
Imports vellaLix.Data

Public Class TitlesPresenter
    Private _view As ITitles

    Private _uOW As DevExpress.Xpo.UnitOfWork
    Public Property uOW() As DevExpress.Xpo.UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As DevExpress.Xpo.UnitOfWork)
            _uOW = value
        End Set
    End Property


    Sub New(ByVal view As ITitles)
        Me._view = view

        Init()
    End Sub

    Private Sub Init()
        uOW = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)

        TitlesList = New DevExpress.Xpo.XPCollection(Of Data.Titles)(uOW)

        _view.TitlesList = TitlesList
    End Sub


    Private _TitlesList As DevExpress.Xpo.XPCollection(Of Data.Titles)

    Public Property TitlesList() As DevExpress.Xpo.XPCollection(Of Data.Titles)
        Get
            Return _TitlesList
        End Get
        Set(ByVal value As DevExpress.Xpo.XPCollection(Of Data.Titles))
            _TitlesList = value
        End Set
    End Property


    Public Sub Update()
        uOW.CommitChanges()
    End Sub
End Class
