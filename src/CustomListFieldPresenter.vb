' Supplies a custom-list-field editor with two XPO collections that share one unit of work: the
' custom lists and the fields to edit. The view edits the field collection directly. Delete only
' marks an object for removal, and Update commits all pending inserts, edits and deletions
' together.
Imports DevExpress.Xpo
Imports vellaLix.Data
Imports DevExpress.Data.Filtering
Imports MPLicense
Public Class CustomListFieldPresenter
#Region "Private Vars"
    Private _view As ICustomListField
    Private _CustomListFieldList As XPCollection(Of CustomListField)
    Private _uOW As UnitOfWork
#End Region

#Region "Construction"

    Public Sub New(view As ICustomListField)
        ' Created before Init runs, because both collections are bound to this unit of work.
        uOW = New UnitOfWork(XpoDefault.DataLayer)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        _view.CustomListList = New XPCollection(Of CustomList)(uOW)

        CustomListFieldList = New XPCollection(Of CustomListField)(uOW)
        _view.CustomListFieldList = CustomListFieldList
    End Sub
#End Region


#Region "Accessors"

    Public Property CustomListFieldList() As XPCollection(Of CustomListField)
        Get
            Return _CustomListFieldList
        End Get
        Set(ByVal value As XPCollection(Of CustomListField))
            _CustomListFieldList = value
        End Set
    End Property

    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub Delete(ByVal deletedRecord As CustomListField)
        uOW.Delete(deletedRecord)
    End Sub

    Public Sub Update()
        uOW.CommitChanges()
    End Sub
#End Region

End Class
