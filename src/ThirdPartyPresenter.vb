' Supplies a third-party view with a list of Client records obtained from vwClientList and saves
' edits to them. Init creates the unit of work before fetching the list, since the list is loaded
' through it. ReloadList repeats the fetch and rebinds the view, and Update commits pending
' changes.
Imports vellaLix.Data

Public Class ThirdPartyPresenter
    Private _view As IThirdParty

    Sub New(ByVal view As IThirdParty)
        Me._view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)

        GetThirdPartyList()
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


    Private Sub GetThirdPartyList()
        ThirdPartyList = vwClientList.GetThirdPartyList(uOW)
        _view.ThirdPartyList = ThirdPartyList
    End Sub


    Private _ThirdPartyList As DevExpress.Xpo.XPCollection(Of Data.Client)
    Public Property ThirdPartyList() As DevExpress.Xpo.XPCollection(Of Data.Client)
        Get
            Return _ThirdPartyList
        End Get
        Set(ByVal value As DevExpress.Xpo.XPCollection(Of Data.Client))
            _ThirdPartyList = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the view's collection with a new one from the same unit of work.
    ''' </summary>
    Public Sub ReloadList()
        GetThirdPartyList()
    End Sub

    Public Sub Update()
        uOW.CommitChanges()
    End Sub

End Class
