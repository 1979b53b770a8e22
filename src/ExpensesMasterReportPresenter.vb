' Backs an expenses report: construction gives the view every expense category, GetExpenseList
' loads expenses in the view's date range with a computed GST amount, and Save commits edits
' through the one Session that Dispose releases. The GST rate is read from the view once, at
' construction.
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Public Class ExpensesMasterReportPresenter
    Implements IDisposable

    Private ReadOnly _view As IExpensesMasterReport
    Private ReadOnly _gstRate As Double

    Public Property Session() As UnitOfWork = New UnitOfWork(XpoDefault.DataLayer)

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Session IsNot Nothing Then
            Session.Dispose()
            Session = Nothing
        End If
    End Sub

    Public Sub New(ByVal view As IExpensesMasterReport)
        _view = view
        _gstRate = _view.GSTRate
        Init()
    End Sub

    Private Sub Init()
        _view.CategoryExpenses = New XPCollection(Of Data.CategoryExpenses)(Session)
    End Sub

    Public Sub GetExpenseList()
        If (_view.StartDate = DateTime.MinValue) Then
            _view.StartDate = Date.Today
            _view.EndDate = Date.Today.AddDays(30)
        End If

        ' With no start date set, the range defaults to today through 30 days ahead. 86399 seconds
        ' is 23:59:59, so an EndDate at midnight includes that whole day.
        Dim expensesCollection = New XPCollection(Of Data.Expenses)(Session, CriteriaOperator.Parse("[ExpenseDate] >= ? AND [ExpenseDate] <= ?", _view.StartDate, DateAdd(DateInterval.Second, 86399, _view.EndDate)))
        For Each expense As Data.Expenses In expensesCollection
            If (expense.IsGSTIncluded) Then
                ' Backs the GST out of a GST-inclusive total: at a 10% rate, 110 gives 110 −
                ' 110/1.1 = 10, rounded to four places.
                expense.GSTAmount = FormatNumber(Convert.ToDouble(expense.TotalAmount) - Convert.ToDouble(expense.TotalAmount) / (1.0 + _gstRate / 100.0), 4, TriState.True)
            Else
                expense.GSTAmount = 0
            End If
        Next

        ' Removing a row from the bound collection deletes that expense on the next Save.
        expensesCollection.DeleteObjectOnRemove = True

        _view.ExpensesList = expensesCollection
    End Sub

    Public Sub Save()
        Session.CommitChanges()
    End Sub

End Class
