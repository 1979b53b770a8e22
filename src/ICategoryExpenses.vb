' Exposes a read/write XPO collection of expense category records.
Imports DevExpress.Xpo

Public Interface ICategoryExpenses

    Property CategoryExpensesList() As XPCollection(Of vellaLix.Data.CategoryExpenses)

End Interface
