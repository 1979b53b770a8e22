''' <summary>
''' At construction, Init creates a UnitOfWork on XpoDefault.DataLayer. It then gives the view a new
''' XPCollection of MBS records in that unit of work, after first setting the view's list to
''' Nothing.
''' </summary>
Public Class MBSPresenter

    Private _view As IMBS
    Private _uOW As DevExpress.Xpo.UnitOfWork
    Private _MBSList As DevExpress.Xpo.XPCollection(Of Data.MBS)

    Public Sub New(view As IMBS)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        _uOW = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
        _view.MBSList = Nothing
        _view.MBSList = New DevExpress.Xpo.XPCollection(Of Data.MBS)(_uOW)
    End Sub

    Public Property MBSList() As DevExpress.Xpo.XPCollection(Of Data.MBS)
        Get
            Return _MBSList
        End Get
        Set(ByVal value As DevExpress.Xpo.XPCollection(Of Data.MBS))
            _MBSList = value
        End Set
    End Property

End Class
