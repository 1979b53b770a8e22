' Shows and saves meeting types, which are stored as Client records rather than in a table of
' their own. Init creates the unit of work, builds a filtered collection on it and passes that
' collection to the view. Update later commits the view's edits through the same unit of work.
Imports vellaLix.Data

Public Class MeetingTypePresenter
    Private _view As IMeetingType

    Sub New(ByVal view As IMeetingType)
        Me._view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
        ' Only Client rows whose ClientEntryTypeID equals the MeetingType enum value are loaded.
        MeetingTypeList = New DevExpress.Xpo.XPCollection(Of Data.Client)(uOW, New DevExpress.Data.Filtering.BinaryOperator("ClientEntryTypeID", ClientEntryType.MeetingType))

        _view.MeetingTypeList = MeetingTypeList
    End Sub

    Private _MeetingTypeList As DevExpress.Xpo.XPCollection(Of Data.Client)
    Public Property MeetingTypeList() As DevExpress.Xpo.XPCollection(Of Data.Client)
        Get
            Return _MeetingTypeList
        End Get
        Set(ByVal value As DevExpress.Xpo.XPCollection(Of Data.Client))
            _MeetingTypeList = value
        End Set
    End Property

    Public Sub Update()
        uOW.CommitChanges()
    End Sub


    Private _uOW As DevExpress.Xpo.UnitOfWork
    Public Property uOW() As DevExpress.Xpo.UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As DevExpress.Xpo.UnitOfWork)
            _uOW = value
        End Set
    End Property
    End Class
