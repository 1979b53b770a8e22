''' <summary>
''' Hands the view a MedicareAuthGroup collection built lazily. The constructor reads
''' MedicareAuthGroupList, which creates the collection on first access from uOW. uOW in turn
''' creates a UnitOfWork on XpoDefault.DataLayer on first access, and later reads of either property
''' return the same instance.
''' </summary>
Public Class MedicareAuthGroupPresenter
    Private _medicareAuthGroupList As DevExpress.Xpo.XPCollection(Of Data.MedicareAuthGroup)
    Private _uOW As DevExpress.Xpo.UnitOfWork
    Private _view As IMedicareAuthGroup

    Sub New(view As IMedicareAuthGroup)
        _view = view
        _view.MedicareAuthGroupList = MedicareAuthGroupList
    End Sub

    Public ReadOnly Property MedicareAuthGroupList As DevExpress.Xpo.XPCollection(Of Data.MedicareAuthGroup)
        Get
            If IsNothing(_medicareAuthGroupList) Then
                _medicareAuthGroupList = New DevExpress.Xpo.XPCollection(Of Data.MedicareAuthGroup)(uOW)
            End If
            Return _medicareAuthGroupList
        End Get
    End Property

    Public ReadOnly Property uOW As DevExpress.Xpo.UnitOfWork
        Get
            If IsNothing(_uOW) Then _uOW = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
            Return _uOW
        End Get
    End Property

End Class
