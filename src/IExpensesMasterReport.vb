' Expenses report contract: it receives expense records write-only, exchanges the start and end
' dates and expense categories, and supplies a GST rate as a Double.
Imports DevExpress.Xpo
Public Interface IExpensesMasterReport

    WriteOnly Property ExpensesList As XPCollection(Of Data.Expenses)
    ReadOnly Property GSTRate() As Double
    Property StartDate() As DateTime
    Property EndDate() As DateTime
    Property CategoryExpenses() As XPCollection(Of Data.CategoryExpenses)

End Interface
