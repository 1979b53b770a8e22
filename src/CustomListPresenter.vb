' Loads all custom lists into one XPO collection on a unit of work created by the constructor, and
' hands that collection to the view. The caller can mark lists for deletion and then commit every
' pending change with Update.
Imports DevExpress.Xpo
Imports vellaLix.Data
Public Class CustomListPresenter
#Region "Private Vars"
    Private _view As ICustomList
    Private _uOW As UnitOfWork
    Private _CustomListList As XPCollection(Of CustomList)
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property
#End Region

#Region "Construction"
    Public Sub New(view As ICustomList)
        ' Must be set before Init, which creates the collection on this unit of work.
        uOW = New UnitOfWork(XpoDefault.DataLayer)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        CustomListList = New XPCollection(Of CustomList)(uOW)
        _view.CustomListList = CustomListList
    End Sub
#End Region

#Region "Accessors"

    Public Property CustomListList() As XPCollection(Of CustomList)
        Get
            Return _CustomListList
        End Get
        Set(ByVal value As XPCollection(Of CustomList))
            _CustomListList = value
        End Set
    End Property

    Public Sub Delete(ByVal deletedRecord As CustomList)
        uOW.Delete(deletedRecord)
    End Sub

    Public Sub Update()
        uOW.CommitChanges()
    End Sub
#End Region
End Class
