Namespace vellaLix.Data

    Public Class Expenses
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ExpenseGUID As Guid
        Public Property ExpenseDate As Date
        ''' <summary>
        ''' The category is a bare Guid rather than an XPO reference.
        ''' </summary>
        Public Property CategoryExpenseGUID As Guid
        Public Property TotalAmount As Decimal
        Public Property IsGSTIncluded As Boolean
        ''' <summary>
        ''' Stored separately: nothing in this class derives it from TotalAmount or IsGSTIncluded.
        ''' </summary>
        Public Property GSTAmount As Decimal
    End Class

End Namespace
