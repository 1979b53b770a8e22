' Supplies a custom-list-item editor with the custom lists and the list items, both loaded through
' one XPO unit of work. The constructor creates that unit of work before Init builds the
' collections. Edits in the view and calls to Delete stay pending in the unit of work until Update
' commits them all at once.
Imports DevExpress.Xpo
Imports vellaLix.Data
Public Class CustomListItemPresenter
#Region "Private Vars"
    Private _view As ICustomListItem
    Private _uOW As UnitOfWork
    Private _CustomListItemList As XPCollection(Of CustomListItem)
#End Region

#Region "Construction"

    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(view As ICustomListItem)
        uOW = New UnitOfWork(XpoDefault.DataLayer)
        _view = view
        Init()
    End Sub

    Private Sub Init()

        _view.CustomListList = New XPCollection(Of CustomList)(uOW)

        CustomListItemList = New XPCollection(Of CustomListItem)(uOW)
        _view.CustomListItemList = CustomListItemList
    End Sub
#End Region


#Region "Accessors"

    Public Property CustomListItemList() As XPCollection(Of CustomListItem)
        Get
            Return _CustomListItemList
        End Get
        Set(ByVal value As XPCollection(Of CustomListItem))
            _CustomListItemList = value
        End Set
    End Property

    Public Sub Delete(ByVal deletedRecord As CustomListItem)
        ' Only marks the item as deleted in the unit of work; the row stays in the database until
        ' Update.
        uOW.Delete(deletedRecord)
    End Sub

    Public Sub Update()
        uOW.CommitChanges()
    End Sub
#End Region

End Class
