Namespace vellaLix.Data

    ''' <summary>GeneralLedger.InvoiceStatus values of payments, credits and refunds.</summary>
    Public Enum RowStatus
        Void_RowStatus = 6
    End Enum

End Namespace
