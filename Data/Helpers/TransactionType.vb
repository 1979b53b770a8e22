Namespace vellaLix.Data

    ''' <summary>GeneralLedger.GLTransactionTypeID values.</summary>
    Public Enum TransactionType
        Payment = 1
        Invoice = 2
        Refund = 3
        ''' <summary>The refund numbering (a refund in cash or back to a credit card).</summary>
        RefundOrCreditCard = 3
        Credit = 4
        Quote = 5
    End Enum

End Namespace
