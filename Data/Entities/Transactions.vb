Namespace vellaLix.Data

    ''' <summary>A ledger row of sp_ClientTransactions(IncDeletedVoided), read by position in this member order.</summary>
    <NonPersistent>
    Public Class Transactions
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key> Public Property GLGUID As Guid
        Public Property GLID As Integer
        Public Property GLTransactionTypeID As Integer
        Public Property GLTransactionDateTime As Date
        Public Property GLAmount As Decimal
        Public Property InvoiceStatus As Integer
    End Class

End Namespace
