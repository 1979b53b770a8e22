''' <summary>
''' Gives the view a SnippetCategory collection tied to a UnitOfWork created at construction on
''' XpoDefault.DataLayer. Edits made through that collection stay pending until Update calls
''' CommitChanges on the same unit of work.
''' </summary>
Public Class SnippetCategoryPresenter

    Private _view As ISnippetCategory
    Private _uOW As DevExpress.Xpo.UnitOfWork
    Private _SnippetCategoryList As DevExpress.Xpo.XPCollection(Of Data.SnippetCategory)

    ''' <summary>
    ''' Settable from outside, but the view's collection stays bound to the unit of work created in
    ''' Init, so Update commits its edits only while uOW still holds that instance.
    ''' </summary>
    Public Property uOW As DevExpress.Xpo.UnitOfWork
        Get
            Return _uOW
        End Get
        Set(value As DevExpress.Xpo.UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(view As ISnippetCategory)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
        _view.SnippetCategoryList = New DevExpress.Xpo.XPCollection(Of Data.SnippetCategory)(uOW)
    End Sub

    Public Property SnippetCategoryList() As DevExpress.Xpo.XPCollection(Of Data.SnippetCategory)
        Get
            Return _SnippetCategoryList
        End Get
        Set(ByVal value As DevExpress.Xpo.XPCollection(Of Data.SnippetCategory))
            _SnippetCategoryList = value
        End Set
    End Property


    Public Sub Update()
        uOW.CommitChanges()
    End Sub

End Class
