' Binds the view to a GSTCode collection loaded through the presenter's own UnitOfWork. Edits and
' deletions from the view are queued in that unit and reach the data layer only when Update
' commits them.
Imports vellaLix.Data
Imports DevExpress.Xpo

Public Class GSTCodePresenter
    Private _view As IGSTCode

    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property


    Public Sub New(ByVal view As IGSTCode)
        ' Set before Init, which builds the collection on this unit.
        Me.uOW = New UnitOfWork(XpoDefault.DataLayer)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        Me.GSTCodeList = New XPCollection(Of GSTCode)(uOW)
        _view.GSTCodeList = GSTCodeList
    End Sub

    Public Sub Delete(ByVal deletedRecord As GSTCode)
        ' Only marks the record for deletion in the unit; nothing is removed until Update.
        uOW.Delete(deletedRecord)
    End Sub
    Public Sub Update()
        uOW.CommitChanges()
    End Sub


    Private _GSTCodeList As XPCollection(Of GSTCode)
    Public Property GSTCodeList() As XPCollection(Of GSTCode)

        Get
            Return _GSTCodeList
        End Get

        Set(ByVal value As XPCollection(Of GSTCode))
            _GSTCodeList = value
        End Set

    End Property
End Class
