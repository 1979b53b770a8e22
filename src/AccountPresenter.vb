' Loads every Account record into an XPCollection, hands it to the view for editing and saves the
' edits back. The collection and its UnitOfWork are created once in the constructor, so Update
' commits whatever the view changed through that same collection.
Imports DevExpress.Xpo

Public Class AccountPresenter
    Dim _view As IAccount

    Public Sub New(ByVal view As IAccount)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New UnitOfWork(XpoDefault.DataLayer)
        AccountList = New XPCollection(Of Data.Account)(uOW)
        _view.AccountList = AccountList
    End Sub

    Private _AccountList As XPCollection(Of Data.Account)
    Public Property AccountList() As XPCollection(Of Data.Account)
        Get
            Return _AccountList
        End Get
        Set(ByVal value As XPCollection(Of Data.Account))
            _AccountList = value
        End Set
    End Property

    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property


    Public Sub Update()
        ' Writes every change tracked by the unit of work, including rows added, edited or removed
        ' through AccountList.
        uOW.CommitChanges()
    End Sub
End Class
