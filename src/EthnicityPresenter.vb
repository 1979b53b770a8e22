' Loads every Ethnicity record into an editable collection for an ethnicity view and saves the
' view's edits. The constructor creates the unit of work before Init binds the collection to it.
' Update commits all pending changes through that same unit of work.
Imports vellaLix.Data

Public Class EthnicityPresenter

    Private _view As IEthnicity

    Private _uOW As DevExpress.Xpo.UnitOfWork
    Public Property uOW() As DevExpress.Xpo.UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As DevExpress.Xpo.UnitOfWork)
            _uOW = value
        End Set
    End Property


    Sub New(ByVal view As IEthnicity)
        ' This must come before Init, because the collection built there is bound to this unit of
        ' work.
        uOW = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
        Me._view = view
        Init()
    End Sub

    Private Sub Init()
        EthnicityList = New DevExpress.Xpo.XPCollection(Of Data.Ethnicity)(uOW)
        _view.EthnicityList = EthnicityList
    End Sub

    Public Sub Update()
        uOW.CommitChanges()
    End Sub

    Private _EthnicityList As DevExpress.Xpo.XPCollection(Of Data.Ethnicity)
    Public Property EthnicityList() As DevExpress.Xpo.XPCollection(Of Data.Ethnicity)
        Get
            Return _EthnicityList
        End Get
        Set(ByVal value As DevExpress.Xpo.XPCollection(Of Data.Ethnicity))
            _EthnicityList = value
        End Set
    End Property
End Class
