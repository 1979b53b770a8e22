Imports vellaLix.Data
Imports DevExpress.Xpo

#Region "TestFormPresenter"
Public Class TestFormPresenter

    Private _view As ITestForm
    Private _uow As UnitOfWork


    Public Sub New(ByVal view As ITestForm)
        _view = view
        FillGEventList()
    End Sub

    ''' <summary>
    ''' Loads every GEvent into a unit kept in _uow, so SaveChanges writes the edits made through
    ''' the view's list.
    ''' </summary>
    Private Sub FillGEventList()
        _uow = New UnitOfWork(XpoDefault.DataLayer)
        _view.GEventsList = New XPCollection(Of GEvent)(_uow)


    End Sub

    Public Sub SaveChanges()
        _uow.CommitChanges()
    End Sub
End Class
#End Region
