Namespace vellaLix.Data

    ''' <summary>Named by src only as a list bound to a view: the key (Expenses.CategoryExpenseGUID holds it) only.</summary>
    Public Class CategoryExpenses
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property CategoryExpenseGUID As Guid
    End Class

End Namespace
