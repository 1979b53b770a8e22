' Loads CategoryExpenses objects into a collection bound to its own UnitOfWork and hands it to the
' view as soon as the presenter is built. Edits made through the view stay pending in that unit
' until Update commits them.
Imports vellaLix.Data
Imports DevExpress.Xpo
Imports vellaLix

Public Class CategoryExpensesPresenter
    Private _view As ICategoryExpenses

    Public Sub New(ByVal view As ICategoryExpenses)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        ' The unit must exist before the collection, which is bound to it and has its edits
        ' tracked there.
        uOW = New UnitOfWork(XpoDefault.DataLayer)
        CategoryExpensesList = New XPCollection(Of CategoryExpenses)(uOW)
        _view.CategoryExpensesList = CategoryExpensesList

    End Sub

    Private _CategoryExpensesList As XPCollection(Of CategoryExpenses)
    Public Property CategoryExpensesList() As XPCollection(Of CategoryExpenses)

        Get
            Return _CategoryExpensesList
        End Get

        Set(ByVal value As XPCollection(Of CategoryExpenses))
            _CategoryExpensesList = value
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
        ' Writes every change pending in the unit to the data layer in one commit.
        uOW.CommitChanges()
    End Sub

End Class
